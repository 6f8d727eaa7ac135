Imports System.Xml
Imports ActivationSecurity

Namespace Global.CGSecurity

    ''' <summary>
    ''' The licence that the activation service issues (the text of Menu.xml): encrypted with
    ''' ActivationSecurityClass, it holds the machine it was issued for (ProcessorID, SerialNo) and
    ''' the Key, the encrypted menu. Text that does not decrypt to such a licence throws.
    ''' </summary>
    Public Class LicenseKey
        Private msProcessorID As String
        Private msSerialNo As String
        Private msKey As String

        Public Sub New(ByVal LicenseText As String)
            Dim oSecurity As New ActivationSecurityClass
            Dim oXMLDoc As New XmlDocument
            oXMLDoc.LoadXml(oSecurity.Decrypt(LicenseText.Trim))

            msProcessorID = ReadValue(oXMLDoc, "ProcessorID")
            msSerialNo = ReadValue(oXMLDoc, "SerialNo")
            msKey = ReadValue(oXMLDoc, "Key")
        End Sub

        Private Function ReadValue(ByVal oXMLDoc As XmlDocument, ByVal sName As String) As String
            Dim oNode As XmlNode = oXMLDoc.SelectSingleNode("/LicenseKey/" & sName)
            If oNode Is Nothing Then Throw New FormatException("The licence has no " & sName)
            Return oNode.InnerText
        End Function

        Public ReadOnly Property ProcessorID() As String
            Get
                Return msProcessorID
            End Get
        End Property

        Public ReadOnly Property SerialNo() As String
            Get
                Return msSerialNo
            End Get
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return msKey
            End Get
        End Property
    End Class

End Namespace
