Module FuncoesWindowsForm

    ''' <summary>
    ''' Filtro padrão para controles que convertem strings para valores, 
    ''' Retorna somente números, podendo trabalhar em conjunto com a conversão da função toWdecimal ou outro conversor
    ''' </summary>
    ''' <param name="Keyascii"></param>
    ''' <remarks>use ao digitar caracteres para validar somente números</remarks>
    Public Function SoNumeros(ByVal Keyascii As Short) As Short
        ' Returning 0 swallows the key, so anything but a digit is dropped.
        If InStr("1234567890", Chr(Keyascii)) = 0 Then
            SoNumeros = 0
        Else
            SoNumeros = Keyascii
        End If
        ' This runs after the digit test so that backspace (8) and Enter (13) still pass.
        Select Case Keyascii
            Case 8
                SoNumeros = Keyascii
            Case 13
                SoNumeros = Keyascii
        End Select
    End Function
    ''' <summary>
    ''' grava dados do formato dd/mm/aaaa automatico com barra nas text box
    ''' </summary>
    ''' <param name="txt"></param>
    ''' <param name="tecla"></param>
    ''' <remarks>use sob evento keydown das text box</remarks>
    Public Sub ToDate(ByVal txt As TextBox, ByVal tecla As Short)
        Try
            'validadores
            Dim barra As Integer = 0
            Dim i As Integer
            'deixa data de hoje quando aperta H
            If tecla = 104 Then 'H
                txt.Text = Today.ToShortDateString
                txt.SelectionStart = txt.Text.Length
                Exit Sub
            End If

            For i = 1 To txt.Text.Length
                If Mid(txt.Text, i, 1) = "/" Then
                    barra += 1
                End If
            Next
            'formata data
            If txt.Text.Length = 3 And barra = 0 Then
                txt.Text = Mid(txt.Text, 1, 2) + "/" + Mid(txt.Text, 3)
                txt.SelectionStart = txt.Text.Length
            ElseIf txt.Text.Length = 6 And barra = 1 Then
                txt.Text = Mid(txt.Text, 1, 5) + "/" + Mid(txt.Text, 6)
                txt.SelectionStart = txt.Text.Length
            End If
            Dim teclaDigitada As String = Convert.ToChar(tecla)
        Catch ex As Exception

        End Try
    End Sub

End Module
