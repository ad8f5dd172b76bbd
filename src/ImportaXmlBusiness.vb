''' <summary>
''' Routes an event XML string to the deserializer class that matches its event code. Each Case
''' creates a new business object for that code, calls its DeserializeXML with the same string and
''' holds the resulting mapping in a local scoped to that Case. No state is shared between calls,
''' and this dispatcher is the class's only member, so calls can come in any order.
''' </summary>
Public Class ImportaXmlBusiness

    ''' <summary>
    ''' Picks the deserializer for an event XML by its event code.
    ''' </summary>
    Public Function DeserializeXML(ByVal xml As String, ByVal tabela As String) As Object
        ' The Try covers both the dispatch and the deserializer calls, so an exception thrown
        ' inside any per-event class ends here instead of reaching the caller.
        Try
            ' tabela is written without a hyphen, like Evento ("S1200"), not like Codigo
            ' ("S-5012"). Any code not listed, S5012 included, runs no deserializer.
            Select Case tabela
                ' Cases are exact string matches with no fallthrough, so their order does not
                ' matter; S2230 sits after S2300 with no effect. A new event needs its own Case
                ' here, along with its Business and Mapping classes.
                Case "S1000"
                    ' The mapping reference ends with this Case block, but DeserializeXML still
                    ' runs to completion, so parse errors surface in the Catch below.
                    Dim s1000 As S1000Mapping = (New S1000Business).DeserializeXML(xml)
                Case "S1005"
                    Dim s1005 As S1005Mapping = (New S1005Business).DeserializeXML(xml)
                Case "S1010"
                    Dim s1010 As S1010Mapping = (New S1010Business).DeserializeXML(xml)
                Case "S1020"
                    Dim s1020 As S1020Mapping = (New S1020Business).DeserializeXML(xml)
                Case "S1200"
                    Dim s1200 As S1200Mapping = (New S1200Business).DeserializeXML(xml)
                Case "S1202"
                    Dim s1202 As S1202Mapping = (New S1202Business).DeserializeXML(xml)
                Case "S1207"
                    Dim s1207 As S1207Mapping = (New S1207Business).DeserializeXML(xml)
                Case "S1210"
                    Dim s1210 As S1210Mapping = (New S1210Business).DeserializeXML(xml)
                Case "S1298"
                    Dim s1298 As S1298Mapping = (New S1298Business).DeserializeXML(xml)
                Case "S1299"
                    Dim s1299 As S1299Mapping = (New S1299Business).DeserializeXML(xml)
                Case "S2200"
                    Dim s2200 As S2200Mapping = (New S2200Business).DeserializeXML(xml)
                Case "S2300"
                    Dim s2300 As S2300Mapping = (New S2300Business).DeserializeXML(xml)
                Case "S2230"
                    Dim s2230 As S2230Mapping = (New S2230Business).DeserializeXML(xml)
                Case "S2299"
                    Dim s2299 As S2299Mapping = (New S2299Business).DeserializeXML(xml)
                Case "S2399"
                    Dim s2399 As S2399Mapping = (New S2399Business).DeserializeXML(xml)
                Case "S2400"
                    Dim s2400 As S2400Mapping = (New S2400Business).DeserializeXML(xml)
                Case "S2410"
                    Dim s2410 As S2410Mapping = (New S2410Business).DeserializeXML(xml)
                Case "S2420"
                    Dim s2420 As S2420Mapping = (New S2420Business).DeserializeXML(xml)
                Case "S5001"
                    Dim s5001 As S5001Mapping = (New S5001Business).DeserializeXML(xml)
                Case "S5002"
                    Dim s5002 As S5002Mapping = (New S5002Business).DeserializeXML(xml)

            End Select
        Catch ex As Exception
            ' A deserializer error is shown to the user, and the function returns Nothing.
            MsgBox(ex.ToString)
            Return Nothing
        End Try
    End Function

End Class
