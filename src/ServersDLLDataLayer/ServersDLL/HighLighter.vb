Imports ServersDLL.DataLayer
Namespace Global.ServersDLL
''' <summary>
''' Table 0 of the token file maps keywords to colours; table 1 holds blocks with a start
''' combination, a terminator and a colour.
''' </summary>
Public Class HighLighter
    Dim dsTokens As New DataSet
    Dim htTokens As New Hashtable

    Sub New(ByVal TokensFile As String)
        If Not IO.File.Exists(TokensFile) Then
            Throw New ArgumentException("Could not locate the supplied token file")
        Else
            dsTokens.ReadXml(TokensFile)
        End If

        ' A missing file throws before loading, so an instance always has at least one keyword.
        LoadHashTable()
    End Sub

    Private Sub LoadHashTable()
        If dsTokens Is Nothing Then
            Throw New Exception("No tokens found")
        End If
        If dsTokens.Tables.Count = 0 Then
            Throw New Exception("No tokens found")
        End If
        If dsTokens.Tables(0).Rows.Count = 0 Then
            Throw New Exception("No tokens found")
        End If
        Dim dr As DataRow

        For Each dr In dsTokens.Tables(0).Rows
            If IsDBNull(dr("TOKEN")) Then
                Throw New Exception("Token is empty")
            End If
            If IsDBNull(dr("COLOUR")) Then
                Throw New Exception("Colour is empty")
            End If

            ' Keys are upper-cased for case-insensitive lookup, so two tokens differing only in
            ' case make Add throw.
            htTokens.Add(UCase(dr("TOKEN")), dr("COLOUR"))
        Next
    End Sub

    Public Function HighlightScript(ByVal Script As String) As String

        Dim lngStartPos As Long = 1
        Dim lngEndPos As Long = 0
        Dim strColour As String
        Dim strHTML As String

        Try
            ' Markup characters of the script are written as entities, so the page shows them as text.
            Script = Script.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            ' Positions are 1-based because Left and Mid are used; GetNextToken may also move
            ' lngStartPos forward.
            lngEndPos = GetNextToken(Script, lngStartPos, strColour)

            ' GetNextToken returns Script.Length + 1 when it reaches the end without a match,
            ' which ends the loop.
            While lngEndPos <= Script.Length
                ' check if a token was found
                If lngEndPos - lngStartPos > 0 Then
                    ' construct new string for insertion of display information
                    Script = Left(Script, lngStartPos - 1) & "<FONT COLOR=" & Chr(34) & strColour & Chr(34) & ">" & Mid(Script, lngStartPos, lngEndPos - lngStartPos) & "</FONT>" & Mid(Script, lngEndPos)

                    ' set the end pos for the slice just performed, adding the length of
                    ' the altered portion of string
                    lngEndPos += Len("<FONT COLOR=" & Chr(34) & strColour & Chr(34) & ">" & "</FONT>")

                    ' due to the altered string, move the start position to the first char
                    ' after the token: a delimiter, or the next line after a comment
                    lngStartPos = lngEndPos
                ElseIf lngEndPos = lngStartPos Then
                    Script = Left(Script, lngStartPos - 1) & "<FONT COLOR=" & Chr(34) & strColour & Chr(34) & ">" & Mid(Script, lngStartPos, 1) & "</FONT>" & Mid(Script, lngEndPos)

                    ' set the end pos for the slice just performed, adding the length of
                    ' the altered portion of string
                    lngEndPos += Len("<FONT COLOR=" & Chr(34) & strColour & Chr(34) & ">" & "</FONT>") + 1

                    ' due to the altered string, increase the start position to the first char
                    ' of the next token
                    lngStartPos = lngEndPos
                Else
                    ' Nothing was found here, so scanning resumes after the returned position.
                    lngStartPos = lngEndPos + 1
                End If

                lngEndPos = GetNextToken(Script, lngStartPos, strColour)
            End While


            strHTML = "<HTML>" & vbCrLf & _
                                    "<BODY>" & vbCrLf & _
                                    "<Pre>" & Script & "</Pre>"
            ' Begining terminator
            strHTML = strHTML & "</BODY>" & vbCrLf
            strHTML = strHTML & "</HTML>" & vbCrLf
            HighlightScript = strHTML
            Exit Function

        Catch ex As Exception
            ' Any failure is replaced by this generic message, and the inner exception is not
            ' attached.
            Throw New Exception("Script could not be highlighted")
        End Try
    End Function

    Private Function ContainsSpecialToken(ByVal strScript As String, ByVal Slice As String, ByRef lngStartPos As Long, ByRef lngEndPos As Long, _
                ByRef strColour As String) As Boolean
        Dim dr As DataRow
        Dim alStartCombinations As New ArrayList

        ' ******************************
        ' This function will only check
        ' for tokens which are of length
        ' greater than 1
        ' ******************************
        Try
            ' get all the start combinations grouped together
            ' in order of match size
            For Each dr In dsTokens.Tables(1).Rows
                ' Only combinations beginning with the current character are candidates, kept in
                ' table 1 row order.
                If CStr(dr("Startcombination")).StartsWith(Slice) Then
                    alStartCombinations.Add(dr("Startcombination"))
                End If
            Next

            ' now for each start combination that matched, check if it is in the
            ' supplied string and also get the end combination
            For Each TestSlice As String In alStartCombinations
                ' The candidate is compared against the text at lngStartPos, not at the current
                ' character.
                If Mid(strScript, lngStartPos, Len(TestSlice)) = TestSlice Then
                    Dim strEndTerm As String
                    strEndTerm = GetSpecialDetails(TestSlice, strColour)

                    ' now check if there is an end combination before the end of the supplied script
                    If InStr(CInt(lngStartPos + 1), strScript, strEndTerm) > 0 Then
                        ' The end is set just past the terminator; the caller receives it through
                        ' its loop variable.
                        lngEndPos = InStr(CInt(lngStartPos + 1), strScript, strEndTerm) + Len(strEndTerm)
                        Return True
                    End If
                End If
            Next
            ' A start combination with no terminator after it is skipped, so its text is scanned
            ' as ordinary tokens.
            Return False

        Catch ex As Exception
            Throw New Exception("Could not determine if this is a special character")
        End Try


    End Function

    Private Function GetSpecialDetails(ByVal Startcombination As String, ByRef strColour As String) As String
        Dim dr As DataRow

        Try

            For Each dr In dsTokens.Tables(1).Rows
                If dr("Startcombination") = Startcombination Then
                    strColour = dr("Colour")
                    ' A literal \n in the token file stands for a line break, so a block can end
                    ' at the line end.
                    GetSpecialDetails = CStr(dr("Terminator")).Replace("\n", vbCrLf)
                    Exit Function
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Could not get special details")
        End Try


    End Function

    Private Function GetNextToken(ByVal strScript As String, ByRef lngStartPos As Long, ByRef strColour As String) As Long
        Dim i As Long

        Try
            For i = lngStartPos To strScript.Length

                ' check for special character
                If ContainsSpecialToken(strScript, Mid(strScript, i, 1), lngStartPos, i, strColour) Then
                    Exit For
                ElseIf IsSpecialCharacter(Mid(strScript, i, 1)) Then

                    ' check token
                    If IsToken(Mid(strScript, lngStartPos, i - lngStartPos), strColour) Then
                        ' found token so exit
                        Exit For
                    ElseIf IsToken(Mid(strScript, i, 1), strColour) Then
                        ' The delimiter itself is the token, so the start moves past it.
                        lngStartPos = i + 1
                        Exit For
                    Else
                        ' in case the character afetr the startposition is a token, set the start
                        ' position for the next loop
                        lngStartPos = i + 1
                    End If
                End If
            Next
            ' The returned position is exclusive: the token occupies lngStartPos up to one before
            ' it.
            GetNextToken = i
        Catch ex As Exception
            Throw New Exception("Could not get next token")
        End Try
    End Function

    Private Function IsToken(ByVal strScript As String, ByRef strColour As String) As Boolean
        ' will check if the supplied script is a token
        ' returns the colour

        Dim bIsToken As Boolean = False
        Try
            ' The Hashtable indexer returns Nothing for a missing key instead of throwing.
            If htTokens(UCase(strScript)) IsNot Nothing Then
                strColour = htTokens(UCase(strScript))
                bIsToken = True
            End If
            Return bIsToken
        Catch ex As Exception
            Throw New Exception("Could not dermine if this is a token")
        End Try
    End Function

    Private Function IsSpecialCharacter(ByVal strScript As String) As Boolean
        Try
            Select Case strScript
                ' Only single characters are passed in, so line breaks are caught by vbCr and
                ' vbLf.
                Case Chr(34), ",", " ", "(", ")", "[", "]", vbCrLf, vbTab, "=", ";", vbCr, vbLf
                    Return True
            End Select
            Return False
        Catch ex As Exception
            Throw New Exception("Could not determine if this character is a special character")
        End Try
    End Function

End Class
End Namespace
