' Colors markup in a RichTextBox by walking its text tag by tag, selecting ranges and setting
' their color. Text between tags, comment bodies, element names, attribute names and quoted values
' each get their own HighlightColors value.
Imports System
Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.Utils
Imports DevExpress.LookAndFeel
Imports DevExpress.Utils.Win
Imports DevExpress.XtraBars.Localization
Imports DevExpress.XtraGrid.Columns
Imports System.Runtime.CompilerServices
Imports System.Data.SqlClient
Imports System.Media

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    Public Sub HighlightRTF(ByVal rtb As RichTextBox)
        ' Positions are taken from this copy of the text, so the coloring calls below must not
        ' change the box's text.
        Dim text As String = rtb.Text

        Dim currPos As Integer = 0

        Dim nextTagStartPos As Integer
        Dim nextTagEndPos As Integer

        Dim lastTagEndPos As Integer = -1

        While currPos < text.Length
            nextTagStartPos = text.IndexOf("<"c, currPos)

            If nextTagStartPos < 0 Then
                Exit While
            End If

            ' Inner text is colored only when the next '<' is found, so text after the last tag
            ' stays uncolored.
            If lastTagEndPos > 0 Then
                rtb.[Select](lastTagEndPos + 1, nextTagStartPos - lastTagEndPos - 1)
                rtb.SelectionColor = HighlightColors.HC_INNERTEXT
            End If

            nextTagEndPos = text.IndexOf(">"c, nextTagStartPos + 1)

            ' A '<' with no later '>' ends the scan, so the rest of the text is left as it is.
            If nextTagEndPos < 0 Then
                Exit While
            End If

            currPos = nextTagEndPos + 1
            lastTagEndPos = nextTagEndPos

            ' This read is always in range, because a '>' was found after the '<'.
            If text(nextTagStartPos + 1) = "!"c Then
                rtb.[Select](nextTagStartPos + 1, nextTagEndPos - nextTagStartPos - 1)
                rtb.SelectionColor = HighlightColors.HC_COMMENT
            End If

            ' Index i in tagString is text index nextTagStartPos + 1 + i, which the offsets below
            ' depend on.
            Dim tagString As String = text.Substring(nextTagStartPos + 1, nextTagEndPos - nextTagStartPos - 1)
            Dim inString As Boolean = False
            Dim stringStartPos As Integer = -1
            Dim state As Integer = 0
            Dim nodeStartPos As Integer = 0, attributeStartPos As Integer = 0

            For i As Integer = 0 To tagString.Length - 1
                ' The toggle runs before the checks below, so inString is True on an opening quote
                ' and False on its closing one.
                If tagString(i) = """"c Then
                    inString = Not inString
                End If

                If inString AndAlso tagString(i) = """"c Then
                    stringStartPos = i
                ElseIf tagString(i) = """"c Then
                    ' Colors only the characters between the quotes. For `<a href="x">` at index
                    ' 10, the quotes are at tagString 7 and 9, which selects one character at
                    ' 7+10+2=19, the x.
                    rtb.[Select](stringStartPos + nextTagStartPos + 2, i - stringStartPos - 1)
                    rtb.SelectionColor = HighlightColors.HC_STRING
                End If

                ' 0 skips leading spaces, 1 reads the name, 2 skips spaces, 3 reads an attribute
                ' name up to a space or '=', and 4 waits for the closing quote before going back
                ' to 2.
                Select Case state
                    Case 0
                        If Not Char.IsWhiteSpace(tagString, i) Then
                            nodeStartPos = i
                            state = 1
                        End If
                        Exit Select
                    Case 1
                        If Char.IsWhiteSpace(tagString, i) Then
                            rtb.[Select](nodeStartPos + nextTagStartPos, i - nodeStartPos + 1)
                            rtb.SelectionColor = HighlightColors.HC_NODE
                            state = 2
                        End If
                        Exit Select
                    Case 2
                        If Not Char.IsWhiteSpace(tagString, i) Then
                            attributeStartPos = i
                            state = 3
                        End If
                        Exit Select
                    Case 3
                        If Char.IsWhiteSpace(tagString, i) OrElse tagString(i) = "="c Then
                            rtb.[Select](attributeStartPos + nextTagStartPos, i - attributeStartPos + 1)
                            rtb.SelectionColor = HighlightColors.HC_ATTRIBUTE
                            state = 4
                        End If
                        Exit Select
                    Case 4
                        If tagString(i) = """"c AndAlso Not inString Then
                            state = 2
                        End If
                        Exit Select
                End Select
            Next

            ' A name with no whitespace after it, such as `<br>`, never leaves state 1, so the
            ' whole tag content is colored here.
            If state = 1 Then
                rtb.[Select](nextTagStartPos + 1, tagString.Length)
                rtb.SelectionColor = HighlightColors.HC_NODE
            End If
        End While

        ' Clears the last selection so the caret returns to the start.
        rtb.SelectionStart = 0
        rtb.SelectionLength = 0
    End Sub

End Class
