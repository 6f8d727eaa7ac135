Imports System.Management

Namespace Global.CGSecurity

    ''' <summary>
    ''' This machine's identity, to which a licence is tied: the processor's ID and the serial
    ''' number of the system volume, read through WMI.
    ''' </summary>
    Public Class Activation
        Private msProcessorID As String = ""
        Private msSerialNo As String = ""

        Public Sub New()
            Dim oObject As ManagementObject

            For Each oObject In New ManagementObjectSearcher("SELECT ProcessorId FROM Win32_Processor").Get()
                msProcessorID = CStr(oObject("ProcessorId"))
                Exit For
            Next

            For Each oObject In New ManagementObjectSearcher("SELECT VolumeSerialNumber FROM Win32_LogicalDisk WHERE DeviceID = 'C:'").Get()
                msSerialNo = CStr(oObject("VolumeSerialNumber"))
                Exit For
            Next
        End Sub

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
    End Class

End Namespace
