' Marks a sent batch of events as accepted by passing each event held in the form's per-type lists
' to the matching Business class's UpdateEventoAceito. GravarProtocolo is the only method here. It
' visits the lists in a fixed order, skips any list that is Nothing, and for most event types
' limits the updates to events whose IdESocial appears in an optional list of IDs. The protocol
' string is copied onto S1070 events and onto the periodic S1200, S1202, S1207, S1210, S1299 and
' S1298 events before they are updated, while the other types are saved without it. The lists are
' read from form fields, so the method works on whatever they hold when it is called.
Imports System.ServiceModel
Imports StimulsoftReports
Imports BraleLio.WsLote
Imports BraleLio.WsConsulta
Imports DevExpress.XtraBars
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraProgress
Imports BraleLio.BusinessImagem

Partial Public Class PrincipalForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Passing Nothing as listaIDesocialInserido updates every event in each non-null list. Passing
    ''' a list, even an empty one, turns on filtering in the groups that check it. With an empty
    ''' list those groups update nothing, because a For loop from 0 to -1 never runs. S1000, S1005,
    ''' S1020 and S1070 never look at the list and update all their events either way.
    ''' </summary>
    Private Sub GravarProtocolo(protocolo As String, Optional listaIDesocialInserido As List(Of String) = Nothing)

        ' Receives the Boolean from each UpdateEventoAceito call. Every assignment replaces the
        ' previous one, so after the loops it holds only the result of the last update made. The
        ' Sub returns nothing to its caller.
        Dim atualizou As Boolean

        ' Each group is guarded by a Nothing check, so a list the form has not created is skipped
        ' instead of raising an exception. No exception from a business call is caught here. If
        ' one is thrown, the method stops, later groups are not processed, and this code does
        ' nothing to undo updates already made by earlier calls.
        If Not IsNothing(s1000List) Then
            For Each eve In s1000List
                ' A new Business instance is created for every event. S1000 events are updated
                ' without the ID filter and without setting the protocol.
                atualizou = New S1000Business().UpdateEventoAceito(eve)
            Next
        End If

        ' S1005 follows the same unfiltered pattern as S1000, so every event in the list is
        ' updated regardless of the ID list.
        If Not IsNothing(s1005List) Then
            For Each eve In s1005List
                atualizou = New S1005Business().UpdateEventoAceito(eve)
            Next
        End If

        ' From S1010 on, most groups check the ID list per event. The exceptions are S1020 and
        ' S1070, which stay unfiltered.
        If Not IsNothing(s1010List) Then
            For Each eve In s1010List
                If Not IsNothing(listaIDesocialInserido) Then
                    ' Each event scans the whole ID list, so the work grows with the number of
                    ' events times the number of IDs. The loop does not stop at the first match,
                    ' so an ID listed twice triggers UpdateEventoAceito twice for the same event.
                    For i = 0 To listaIDesocialInserido.Count - 1
                        ' Calling ToString on a String entry returns the same text, so this is a
                        ' plain string comparison. For example, if the ID list holds "A" and "B"
                        ' and s1010List holds events with IdESocial "A" and "C", only the "A"
                        ' event is updated. The "C" event is left untouched.
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S1010Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    ' With no ID list supplied, every S1010 event is updated.
                    atualizou = New S1010Business().UpdateEventoAceito(eve)
                End If
            Next
        End If
        ' S1020, like S1000 and S1005, has no ID filter and does not set the protocol.
        If Not IsNothing(s1020List) Then
            For Each eve In s1020List
                atualizou = New S1020Business().UpdateEventoAceito(eve)
            Next
        End If

        If Not IsNothing(s1070List) Then
            For Each eve In s1070List
                ' S1070 is the only non-periodic type that gets the protocol assigned before its
                ' update. Because no filter applies here, every S1070 event receives it.
                eve.Protocolo = protocolo
                atualizou = New S1070Business().UpdateEventoAceito(eve)
            Next
        End If

        ' S2190 through S3000 below repeat the S1010 pattern, each with its own Business class.
        ' None of them assigns Protocolo, so those events are saved with whatever protocol value
        ' they already carried.
        If Not IsNothing(s2190List) Then
            For Each eve In s2190List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2190Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2190Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' Same pattern for S2200: filter by IdESocial when an ID list is given, otherwise update
        ' every event.
        If Not IsNothing(s2200List) Then
            For Each eve In s2200List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2200Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2200Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' Same filtered pattern for S2205. Its property is written idESocial, and Visual Basic
        ' resolves member names without regard to case.
        If Not IsNothing(s2205List) Then
            For Each eve In s2205List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.idESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2205Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2205Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2206List) Then
            For Each eve In s2206List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2206Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2206Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' Same filtered pattern for S2230. Like S2205, it uses the lower-case spelling idESocial.
        If Not IsNothing(s2230List) Then
            For Each eve In s2230List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.idESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2230Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2230Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2231List) Then
            For Each eve In s2231List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2231Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2231Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2298List) Then
            For Each eve In s2298List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2298Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2298Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2299List) Then
            For Each eve In s2299List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2299Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2299Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2300List) Then
            For Each eve In s2300List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2300Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2300Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2306List) Then
            For Each eve In s2306List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2306Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2306Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(S2399List) Then
            For Each eve In S2399List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2399Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2399Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2400List) Then
            For Each eve In s2400List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2400Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2400Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2405List) Then
            For Each eve In s2405List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2405Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2405Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2410List) Then
            For Each eve In s2410List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2410Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2410Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2416List) Then
            For Each eve In s2416List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2416Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2416Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2418List) Then
            For Each eve In s2418List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2418Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2418Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        If Not IsNothing(s2420List) Then
            For Each eve In s2420List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2420Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2420Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S3000 closes the non-periodic groups and follows the same filtered pattern without
        ' assigning a protocol.
        If Not IsNothing(s3000List) Then
            For Each eve In s3000List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S3000Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S3000Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        'eventos periodicos
        If Not IsNothing(s1200List) Then
            ' The periodic groups add one step: the protocol is assigned to the event just before
            ' its update.
            For Each eve In s1200List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            ' The protocol is assigned only inside the match. An event whose ID is
                            ' not in the list keeps its previous Protocolo and is not updated. For
                            ' example, with protocolo "P" and an ID list holding only "A", an
                            ' S1200 event "A" gets "P" and is saved, while event "B" is left as it
                            ' was.
                            eve.Protocolo = protocolo
                            atualizou = New S1200Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    ' With no ID list, every S1200 event receives the protocol before its update.
                    eve.Protocolo = protocolo
                    atualizou = New S1200Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S1202 repeats the S1200 pattern: filter when an ID list is given, assign the protocol,
        ' then update.
        If Not IsNothing(s1202List) Then
            For Each eve In s1202List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            eve.Protocolo = protocolo
                            atualizou = New S1202Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    eve.Protocolo = protocolo
                    atualizou = New S1202Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S1207 repeats the S1200 pattern, with the protocol assigned only to events that are
        ' updated.
        If Not IsNothing(s1207List) Then
            For Each eve In s1207List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            eve.Protocolo = protocolo
                            atualizou = New S1207Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    eve.Protocolo = protocolo
                    atualizou = New S1207Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S1210 repeats the S1200 pattern, with the protocol assigned only to events that are
        ' updated.
        If Not IsNothing(s1210List) Then
            For Each eve In s1210List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            eve.Protocolo = protocolo
                            atualizou = New S1210Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    eve.Protocolo = protocolo
                    atualizou = New S1210Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S1299 repeats the S1200 pattern. Within this method it is handled before S1298.
        If Not IsNothing(s1299List) Then
            For Each eve In s1299List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            eve.Protocolo = protocolo
                            atualizou = New S1299Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    eve.Protocolo = protocolo
                    atualizou = New S1299Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S1298 repeats the S1200 pattern and is the last group that assigns the protocol.
        If Not IsNothing(s1298List) Then
            For Each eve In s1298List

                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            eve.Protocolo = protocolo
                            atualizou = New S1298Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    eve.Protocolo = protocolo
                    atualizou = New S1298Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S2210, S2220 and S2240 come after the periodic groups. Like the other S2 types, they use
        ' the ID filter and do not assign Protocolo.
        If Not IsNothing(s2210List) Then
            For Each eve In s2210List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2210Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2210Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' Same filtered pattern for S2220, with no protocol assignment.
        If Not IsNothing(s2220List) Then
            For Each eve In s2220List
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2220Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2220Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

        ' S2240 is the last group processed. Once it finishes, atualizou holds only the outcome of
        ' whichever UpdateEventoAceito call ran last across all groups.
        If Not IsNothing(s2240List) Then
            For Each eve In s2240List
                ' When an ID list is supplied, an S2240 event that matches none of its entries is
                ' skipped entirely. An ID that appears more than once updates the matching event
                ' that many times.
                If Not IsNothing(listaIDesocialInserido) Then
                    For i = 0 To listaIDesocialInserido.Count - 1
                        If eve.IdESocial = listaIDesocialInserido(i).ToString Then
                            atualizou = New S2240Business().UpdateEventoAceito(eve)
                        End If
                    Next
                Else
                    atualizou = New S2240Business().UpdateEventoAceito(eve)
                End If
            Next
        End If

    End Sub

End Class
