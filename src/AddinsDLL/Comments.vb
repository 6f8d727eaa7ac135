' Builds comment blocks from language-specific templates in Comments.xml. GetComment fills the
' template's @@ placeholders with the date, function name, configured user name, wrapped
' description and tab indent, then pads each line. Descriptions over 72 characters go through
' SQLLineLimit. It breaks long lines near 73 characters at a blank and prefixes each continuation
' line with the indent and the language's comment marker.
Imports System.Windows.Forms.Application

Public Class Comments
	Private moOptions As GeneratorOptions.GeneratorOptions
	Public Sub New(ByVal pGenerationOptions As GeneratorOptions.GeneratorOptions)
		moOptions = pGenerationOptions
	End Sub

	Public Function GetComment(ByVal CommentType As String, ByVal pFunctioName As String, ByVal pAuthor As String, ByVal pDescription As String, ByVal pIndentTabs As Integer, ByVal pLanguage As String) As String
		' A fresh Template is loaded on every call, read from the application's startup folder for
		' the requested language.
		Dim loTemplate As New Template(pLanguage, StartupPath & "\Comments.xml", moOptions)
		Dim lcComment As String
		lcComment = loTemplate.GetItem(CommentType)
		lcComment = lcComment.Replace("@@CREATIONDATE", Now.ToLongDateString)
		lcComment = lcComment.Replace("@@FUNCTIONNAME", pFunctioName)
		lcComment = lcComment.Replace("@@AUTHOR", moOptions.CodeGenerationOptions.GenerationUserName)
		' The description is wrapped before it is substituted, so its continuation lines already
		' carry the indent and comment marker.
		lcComment = lcComment.Replace("@@DESCRIPTION", ApplyLineLimit(pDescription, pIndentTabs, pLanguage, loTemplate))
		lcComment = lcComment.Replace("@@INDENT", GetIndent(pIndentTabs))
		Return AlignRight(lcComment, pIndentTabs, pLanguage)
	End Function

	''' <summary>
	''' Only descriptions longer than 72 characters are rewrapped; shorter ones come back unchanged
	''' whatever the language.
	''' </summary>
	Private Function ApplyLineLimit(ByVal pDescription As String, ByVal pIndentTabs As Integer, ByVal pLanguage As String, ByVal pTemplate As Template) As String
		Const lcMaxLen As Integer = 72
		If pDescription.Length > lcMaxLen Then
			Return SQLLineLimit(pDescription, pIndentTabs, pLanguage, pTemplate)
		End If
		If pLanguage = "TSQL" Then
			Return pDescription
		Else
			Return pDescription
		End If
	End Function


	''' <summary>
	''' Wraps each line piece longer than 73 characters. The first chunk keeps its own text, while
	''' later chunks are trimmed and prefixed with indent plus comment marker. Shorter pieces pass
	''' through unchanged.
	''' </summary>
	Private Function SQLLineLimit(ByVal pString As String, ByVal pIndentTabs As Integer, ByVal pLanguage As String, ByVal pTemplate As Template) As String
		Dim lcNewString As String
		Dim lcLines As New ArrayList()
		Dim lnCount As Integer = 0
		Dim loLineItems As String()
		Dim lcCurrent As String
		Dim lcIndent As String
		Dim lcTmp As String, lcBetween As String
		Dim lnLineIndex As Integer
		Dim lnLastBlank As Integer
		lcIndent = GetIndent(pIndentTabs)
		lnLineIndex = 0
		lnLastBlank = 0
		' For other languages lcBetween stays Nothing, which VB string concatenation treats as
		' empty.
		If pLanguage = "TSQL" Then
			lcBetween = ""
		End If
		' CChar(vbCrLf) yields only the carriage return, so each following line feed stays at the
		' start of the next piece.
		loLineItems = pString.Split(CChar(vbCrLf))
		If loLineItems.Length = 0 Then
			Return loLineItems(0) & " "
		End If
		lcIndent = lcIndent & pTemplate.GetItem("CommentMarker", pLanguage)
		For Each lcCurrent In loLineItems
			' Example: a 100-character piece with its last blank at index 60 gives characters 0 to
			' 59, then the 40 remaining characters, trimmed and marked.
			If lcCurrent.Length > 73 Then
				lcTmp = lcCurrent.Substring(0, 73)
				lnLastBlank = GetLastBlank(lcTmp)
				' With no blank found, the line is cut hard at 73 characters.
				If lnLastBlank = 0 Then lnLastBlank = 73
				lcTmp = lcCurrent.Substring(0, lnLastBlank)
				lcLines.Add(lcTmp & " " & vbCrLf)
				lnLineIndex = lnLastBlank
				While lcTmp > ""
					If lnLineIndex >= lcCurrent.Length Then
						Exit While
					End If
					If (lnLineIndex + 73) > lcCurrent.Length Then
						lcTmp = lcCurrent.Substring(lnLineIndex)
					Else
						lcTmp = lcCurrent.Substring(lnLineIndex, 73)
					End If
					' Only a full 73-character chunk that does not end in a blank is cut back to
					' its last blank; a shorter final chunk is taken whole.
					If (Not lcTmp.EndsWith(" ") And lcTmp.Length = 73) Then
						lnLastBlank = GetLastBlank(lcTmp)
					Else
						lnLastBlank = 0
					End If
					If lnLastBlank > 0 Then
						lcTmp = lcCurrent.Substring(lnLineIndex, lnLastBlank)
						lnLineIndex = lnLineIndex + lnLastBlank
					Else
						' With no usable blank the whole chunk is consumed, so the index always
						' advances and the loop ends.
						lnLineIndex = lnLineIndex + lcTmp.Length
					End If
					lcLines.Add(lcIndent & lcTmp.Trim & lcBetween & vbCrLf)
				End While
			Else
				lcLines.Add(lcCurrent)
			End If
		Next
		For Each lcCurrent In lcLines
			lcNewString = lcNewString & lcCurrent
		Next
		If lcNewString.EndsWith(vbCrLf) Then
			lcNewString = lcNewString.Substring(0, lcNewString.Length - vbCrLf.Length)
		End If
		Return lcNewString
	End Function

	''' <summary>
	''' Returns the length when the string ends in a blank, else the index of the last blank, e.g.
	''' "ab cd" gives 2, or 0 when none exists after position 0.
	''' </summary>
	Private Function GetLastBlank(ByVal pString As String) As Integer
		Dim lnPos As Integer
		If pString.EndsWith(" ") Then Return pString.Length
		lnPos = pString.Length - 1
		While lnPos > 0
			If pString.Substring(lnPos, 1) = " " Then Exit While
			lnPos = lnPos - 1
		End While
		Return lnPos
	End Function
	''' <summary>
	''' A zero or negative count gives an empty string.
	''' </summary>
	Private Function GetIndent(ByVal pIndentTabs As Integer) As String
		Dim lnIndex As Integer
		Dim lcIndent As String
		lcIndent = ""
		If pIndentTabs > 0 Then
			For lnIndex = 1 To pIndentTabs
				lcIndent = lcIndent & vbTab
			Next
		End If
		Return lcIndent
	End Function
	''' <summary>
	''' Pads every non-blank line with spaces to 92 characters plus one per indent tab, e.g. two
	''' tabs gives 94; longer lines stay unchanged.
	''' </summary>
	Private Function AlignRight(ByVal pComment As String, ByVal pIndentTabs As Integer, Optional ByVal pLanguage As String = "VB.NET") As String
		Dim lnBracket As Integer
		Dim lnIndex As Integer
		Dim lnStartAt As Integer
		Dim lcExtraString As String
		Dim laLines() As String
		lcExtraString = ""
		lnStartAt = GetIndent(pIndentTabs).Length + 92
		laLines = pComment.Split(CChar(vbCrLf))
		For lnIndex = 0 To laLines.Length - 1
			If laLines(lnIndex).Trim > "" Then
				If laLines(lnIndex).Length < lnStartAt Then
					laLines(lnIndex) = laLines(lnIndex) & Space(lnStartAt - laLines(lnIndex).Length) & lcExtraString
				End If
			End If
		Next
		' For TSQL the padding on the final line is removed.
		If pLanguage = "TSQL" Then
			laLines(laLines.Length - 1) = laLines(laLines.Length - 1).TrimEnd()
		End If
		Return Join(laLines, vbCr)

	End Function


End Class
