Imports ServersDLL.DataLayer
''' <summary>Extends the Relationship Loader Class, to load relationship in SQL</summary>
''' <remarks>No Remarks</remarks>
Public Class SQLRelationshipLoader
    Inherits RelationshipLoader

#Region " Queries "

    ''' <remarks>Retrieves the foreign key relationships between the tables</remarks>
    Private Const strRelationShips As String = "select fso.name as table_name," & _
                                                "so.name fk_table_name,fsc.name as column_name," & _
                                                "sc.name as fk_column_name from sysreferences sr " & _
                                                "inner join sysobjects fso on sr.fkeyid=fso.id " & _
                                                "inner join sysobjects so on sr.rkeyid=so.id " & _
                                                "inner join syscolumns fsc on sr.fkeyid=fsc.id " & _
                                                "and sr.fkey1=fsc.colid " & _
                                                "inner join syscolumns sc on sr.rkeyid=sc.id " & _
                                                "and sr.rkey1=sc.colid"

#End Region
#Region " Constructor "
    ''' <summary>Constructor</summary>
    ''' <param name="ConnectionString">Passes the Connection String to the Sub Class</param>
    ''' <remarks>No Remarks</remarks>
    Public Sub New(ByVal ConnectionString As ConnectionString.ConnectionString)
        MyBase.New(ConnectionString)
    End Sub
#End Region
    ''' <summary>Iterates across table, and loads each.</summary>
    ''' <remarks>No Remarks</remarks>
    Public Overrides Sub LoadRelationships()
        Dim Daptr As OleDb.OleDbDataAdapter
        Dim DSRelationShips As New System.Data.DataSet
        Dim objCommand As OleDb.OleDbCommand
        Dim intCounter As Integer
        Dim RELine As DataRow

        Try

            ' Only fkey1/rkey1 are joined, so a key over several columns yields one relationship
            ' on its first column pair.
            objCommand = New OleDb.OleDbCommand(strRelationShips, New OleDb.OleDbConnection(oConnectionString.ConnectionString))
            Daptr = New OleDb.OleDbDataAdapter(objCommand)
            Daptr.Fill(DSRelationShips)


            If Not DSRelationShips Is Nothing AndAlso DSRelationShips.Tables.Count > 0 AndAlso DSRelationShips.Tables(0).Rows.Count > 0 Then
                'Test if any relationships were found
                For Each RELine In DSRelationShips.Tables(0).Rows
                    ' table_name and column_name come from the fkeyid side, and fk_table_name and
                    ' fk_column_name from the rkeyid side of sysreferences.
                    oAssocColl.Add(New Relationship(JoinType.TypeLeftJoin, MakeNameLegal(RELine.Item("column_name"), "C"), MakeNameLegal(RELine.Item("table_name"), "T"), MakeNameLegal(RELine.Item("fk_column_name"), "C"), MakeNameLegal(RELine.Item("fk_table_name"), "T")))
                    intCounter += 1
                    ' Same percent formula as the function loader, e.g. the 3rd of 200 rows gives
                    ' CInt(1.5) = 2.
                    ReportLoadProgress(CInt(intCounter / (DSRelationShips.Tables(0).Rows.Count / 100)))

                Next
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If objCommand Is Nothing = False Then
                If objCommand.Connection.State = ConnectionState.Open Then
                    objCommand.Connection.Close()
                End If
                objCommand.Connection.Dispose()
                objCommand.Dispose()
            End If
        End Try
    End Sub

#Region " Private Methods "

    ''' <summary>Replaces all characters but letters and digits with underscores.</summary>
    ''' <param name="OriginalName">The name to be cleaned up</param>
    ''' <param name="Prefix">Prefix for names that don't start with a letter</param>
    ''' <returns>String with the error checked name</returns>
    ''' <remarks></remarks>
    Private Function MakeNameLegal(ByVal OriginalName As String, ByVal Prefix As String) As String
        Dim lcv As Integer
        Dim NewName As New System.Text.StringBuilder
        'Lets fix some trailing spaces
        OriginalName = OriginalName.Trim

        'Loop through the length of the name and replace anything but letters and digits with _
        For lcv = 0 To OriginalName.Length - 1
            ' Unlike the function loader version, no leading @ is stripped and @ is replaced by
            ' "_" like any other symbol.
            If Asc(OriginalName.Substring(lcv, 1)) > 47 AndAlso Asc(OriginalName.Substring(lcv, 1)) < 58 Then
                NewName.Append(OriginalName.Substring(lcv, 1))
            ElseIf Asc(OriginalName.Substring(lcv, 1)) > 96 AndAlso Asc(OriginalName.Substring(lcv, 1)) < 123 Then
                NewName.Append(OriginalName.Substring(lcv, 1))
            ElseIf Asc(OriginalName.Substring(lcv, 1)) > 64 AndAlso Asc(OriginalName.Substring(lcv, 1)) < 91 Then
                NewName.Append(OriginalName.Substring(lcv, 1))
            Else
                NewName.Append("_")
            End If
        Next


        If (Asc(OriginalName.Substring(0, 1)) > 96 AndAlso Asc(OriginalName.Substring(0, 1)) < 123) = False AndAlso (Asc(OriginalName.Substring(0, 1)) > 64 AndAlso Asc(OriginalName.Substring(0, 1)) < 91) = False Then
            NewName.Insert(0, Prefix)
        End If

        Return NewName.ToString
    End Function

    ''' <summary>
    ''' Unlike the function loader version, a leading digit alone does not bracket the name; an
    ''' empty string returns empty.
    ''' </summary>
    Private Function MakeKeyWordLegal(ByVal strInfo As String) As String
        Dim lcv As Integer
        'Loop throug the string to verify legality
        For lcv = 0 To strInfo.Length - 1
            If Asc(strInfo.Substring(lcv, 1)) > 47 AndAlso Asc(strInfo.Substring(lcv, 1)) < 58 Then
                'Fine
            ElseIf Asc(strInfo.Substring(lcv, 1)) > 96 AndAlso Asc(strInfo.Substring(lcv, 1)) < 123 Then
                'Fine
            ElseIf Asc(strInfo.Substring(lcv, 1)) > 64 AndAlso Asc(strInfo.Substring(lcv, 1)) < 91 Then
                'fine
            Else
                Return "[" & strInfo & "]"
            End If
        Next

        'If they got through without a break, then return the field.
        Return strInfo
    End Function
#End Region

End Class
