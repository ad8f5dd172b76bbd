Imports System.Runtime.CompilerServices
Imports System.Xml
Imports System.Text.RegularExpressions

Module ExtendedMethods

    '''<summary>
    '''Pega o texto, formata no formato de casas decimais passado por parâmetro(2 ou 8) e troca o caractere de vírgula por ponto e remove o caractere de ponto se tiver algum.
    '''</summary>
    <Extension()>
    Public Function ToWDecimal(ByVal text As String, Optional casasDecimais As Integer = 2) As Object
        Dim textFormated As String
        Try
            ' Empty text is treated as zero, which gives "0.00".
            If (text = "") Then text = "0"

            ' FormatNumber follows the current culture. Under a comma-decimal culture "1234,5"
            ' becomes "1.234,50", then "1234,50", then "1234.50".
            textFormated = FormatNumber(text, casasDecimais).Replace(".", "").Replace(",", ".")

            Return textFormated
        Catch ex As Exception
            ' On failure the user sees a message and an empty string is returned.
            Utils.MsgBox10("Não é possível converter o texto: " + text + " para WDecimal!",
                           "Favor informar a MILELOR Sistemas",
                           MsgBoxStyle.OkCancel)
            Return ""
        End Try
    End Function


    <Extension()>
    Public Function DateToString(ByVal item As Nullable(Of DateTime)) As String
        Try
            Dim variablesFromDateTime = ""
            ' A null date yields an empty string.
            If Not IsNothing(item) Then
                ' ToUniversalTime runs before formatting, so a local time near midnight can land
                ' on another calendar day.
                variablesFromDateTime = item.Value.ToUniversalTime.ToString("yyyy-MM-dd")
                Return variablesFromDateTime
            Else
                Return variablesFromDateTime
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    <Extension()>
    Public Function IntegerToString(ByVal item As Nullable(Of Integer)) As String
        Try
            Dim variableFromInteger = ""
            ' A null item throws on .Value, so it ends in the Catch and returns "".
            If Not IsNothing(item.Value) Then
                variableFromInteger = item.Value.ToString
                Return variableFromInteger
            Else
                Return variableFromInteger.ToString
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    <Extension()>
    Public Function DecimalToString(ByVal item As Nullable(Of Decimal)) As String
        Try
            Dim variableFromDecimal = ""
            If Not IsNothing(item.Value) Then
                Dim transform1 = item.Value.ToString
                ' ToString follows the current culture; the comma swap gives a dot separator, so
                ' 12,5 becomes "12.5".
                variableFromDecimal = transform1.Replace(",", ".")
                Return variableFromDecimal
            Else
                Return variableFromDecimal.ToString
            End If

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Recebe uma data como texto e retorna o mês anterior no formato yyyy-MM
    ''' </summary>
    <Extension()>
    Public Function RepassaMesFimdeValidade(ByVal data As String) As String

        Try
            ' Parse follows the current culture. A January date yields December of the previous
            ' year.
            Dim datateste = DateTime.Parse(data)
            Dim Menos1Mes = datateste.AddMonths(-1)

            Return Menos1Mes.ToString("yyyy-MM")
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Remove o caractere de dois pontos de uma string
    ''' </summary>
    <Extension()>
    Public Function RemoveDoisPontos(ByVal str As String) As String
        Try
            Dim charsToRemove As String = ":"
            Dim sc As String = ""
            For Each c As Char In charsToRemove
                ' A null str throws here, and the Catch returns Nothing.
                str = str.Replace(c, sc)
            Next

            Return str
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converte XElement para XmlDocument
    ''' </summary>
    <Extension()>
    Public Function ToXmlDocument(ByVal xelement As XElement) As XmlDocument
        Dim xmlDocument As New XmlDocument()
        xmlDocument.Load(xelement.CreateReader())
        Return xmlDocument
    End Function

    ''' <summary>
    ''' verifica se a string é nula ou vazia retornando uma string vazia ou se tem espaços no começo e no fim retira os espaços e retorna o conteúdo sem espaços
    ''' </summary>
    <Extension()>
    Public Function StringOrNothing(ByVal str As String) As String

        Try
            ' Null and empty both give "", so callers get Nothing only from the Catch.
            If (String.IsNullOrEmpty(str)) Then
                Return ""
            End If
            Return str.Trim()
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Recebe uma string como um texto e remove pontos, parênteses, espaços, aspas, vírgulas e pontos e vírgulas.
    ''' </summary>
    <Extension()>
    Function RemoveSpecialCharacters(ByVal input As String) As String
        ' Keeps only ASCII letters, digits and spaces, so accented letters are dropped too: "São"
        ' becomes "So". A quote and a following s are removed together: "Joao's" becomes "Joao".
        Dim regex As New Regex("(?:[^a-z0-9 ]|(?<=['""])s)",
         RegexOptions.IgnoreCase Or RegexOptions.Compiled Or RegexOptions.CultureInvariant)
        Return regex.Replace(input, String.Empty)
    End Function

    <Extension()>
    Public Function FormatDecimalPlaces(ByVal valor As [Decimal]?, ByVal quantidadeCasas As Integer) As [Decimal]?
        Try
            ' The value goes through an N-format string and back, so it is rounded to
            ' quantidadeCasas places: 1234.567 with 2 gives 1234.57. Null is returned unchanged.
            If Not IsNothing(valor) Then
                ' Crie uma formatação N (Numérica) com quantidade de casas decimais passada por parâmetro:
                Dim formatacao = "N" & quantidadeCasas
                ' Converta para string
                Dim valorString = valor.Value.ToString(formatacao)
                ' Converta de volta para Decimal
                Dim valorResultado As [Decimal] = Convert.ToDecimal(valorString)
                ' Convert.ToDecimal accepts the group separators that the N format added, since
                ' both use the current culture.
                Return valorResultado
            Else
                Return valor
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

    <Extension()>
    Public Function ClearString(ByVal text As String) As String
        ' Strips mask punctuation and spaces, so a masked CNPJ or CPF keeps only its digits.
        Dim charsToRemove As String = ":.-,/_()[] "
        Dim substituto As String = ""
        For Each c As Char In charsToRemove
            text = text.Replace(c, substituto)
        Next

        Return text
    End Function

    <Extension()>
    Public Function GetElement(ByVal xml As String) As XmlElement
        Dim xDoc As New XmlDocument()
        ' With no resolver, LoadXml does not fetch external DTDs or entities.
        xDoc.XmlResolver = Nothing
        xDoc.LoadXml(xml)
        Return xDoc.DocumentElement
    End Function

    ''' <summary>
    ''' Pela passagem de um string representando um valor formatado para decimal, valida e retorna
    ''' </summary>
    ''' <param name="valor">String para ser validada e formatada para  utilizar no DataObject</param>
    ''' <returns>Decimal?</returns>
    <Extension()>
    Public Function ConvertStringToDecimalDataObject(valor As String) As Decimal?
        Try
            ' Null or empty input gives an empty Decimal?.
            If Not String.IsNullOrEmpty(valor) Then

                Dim variableFromDecimal As Decimal? = New Decimal?
                Dim transformacao As String = Nothing

                '' Precisa garantir que utilize vírgula e não ponto
                transformacao = valor.Replace(".", ",")
                ' CDec reads the current culture, so a comma decimal separator is expected:
                ' "1234.56" becomes "1234,56". A dot used as a thousands separator is also turned
                ' into a comma.
                variableFromDecimal = CDec(transformacao)
                Return variableFromDecimal
            Else
                Return New Decimal?
            End If
        Catch ex As Exception
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Valida se um CNPJ é válido ou não. Esse método só aceita CNPJ...
    ''' </summary>
    ''' <param name="cnpj">CNPJ que deseja validar</param>
    ''' <returns>True caso seja válido ou False, caso não for</returns>
    <Extension()>
    Function IsCnpj(cnpj As String) As Boolean
        ' Weights for the first check digit (12 base digits) and the second (base plus first check
        ' digit).
        Dim vtot1 As Integer() = New Integer() {5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        Dim vtot2 As Integer() = New Integer() {6, 5, 4, 3, 2, 9, 8, 7, 6, 5, 4, 3, 2}
        cnpj = cnpj.Trim()
        cnpj = cnpj.Replace(".", "").Replace("-", "").Replace("/", "")
        ' The length is checked after the mask is stripped. Any other non-digit that remains makes
        ' Integer.Parse throw.
        If cnpj.Length <> 14 Then
            Return False
        Else
            Dim soma As Integer
            Dim resto As Integer
            Dim digito As String
            Dim cnpjCalculado As String = cnpj.Substring(0, 12)
            soma = 0
            For i As Integer = 0 To 11
                soma += Integer.Parse(cnpjCalculado(i).ToString()) * vtot1(i)
            Next
            resto = (soma Mod 11)
            ' A remainder under 2 gives digit 0; otherwise the digit is 11 minus it, so a
            ' remainder of 7 gives 4.
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If
            digito = resto.ToString()
            cnpjCalculado += digito
            soma = 0
            For i As Integer = 0 To 12
                soma += Integer.Parse(cnpjCalculado(i).ToString()) * vtot2(i)
            Next
            resto = (soma Mod 11)
            If resto < 2 Then
                resto = 0
            Else
                resto = 11 - resto
            End If
            digito += resto.ToString()
            ' The two computed digits must match the last two characters.
            Return cnpj.EndsWith(digito)
        End If
    End Function

End Module
