''' <summary>
''' A change of a job's vacancies (HistoricoVaga): the job code, the act and its date, and the kind of
''' change capped at 3.
''' </summary>
Public Class HistoricoVaga
    Public Property Cargo As Integer?
    Public Property NumeroAto As String
    Public Property Data As Date?
    Public Property Situacao As Integer?
End Class
