' Selects eSocial report rows that belong to the current payroll line, using Boolean predicates
' over S5001RelatorioEsocial. Each filter first requires the row's ind13 to equal linhaFolha.tipo,
' then checks tpValor against a set of codes. Some filters also require IDEvento to be "S2299" or
' "S1200", or exclude codCateg 771. Every filter reads the one shared linhaFolha field, so
' reassigning it changes which rows all of them accept.
Partial Public Class S5001Business

    Partial Friend NotInheritable Class FiltrosRelatorioEsocial
        ''' <summary>
        ''' Must be assigned before any filter runs, because every predicate reads linhaFolha.tipo and
        ''' a Nothing value throws NullReferenceException.
        ''' </summary>
        Public linhaFolha As S5001RelatorioFolha

        Friend Function EhBaseCalculo(x As S5001RelatorioEsocial) As Boolean
            ' tpValor must fall in 11 through 18: a row with tpValor 15 and matching ind13 passes,
            ' while tpValor 19 fails. VB And and Or do not short-circuit, so every comparison is
            ' evaluated.
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 11 Or x.tpValor = 12 Or x.tpValor = 13 Or x.tpValor = 14 Or x.tpValor = 15 Or x.tpValor = 16 Or x.tpValor = 17 Or x.tpValor = 18)
        End Function

        Friend Function EhBaseCalculoS2299(x As S5001RelatorioEsocial) As Boolean
            ' Same test as EhBaseCalculo, narrowed to rows whose IDEvento is exactly "S2299".
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 11 Or x.tpValor = 12 Or x.tpValor = 13 Or x.tpValor = 14 Or x.tpValor = 15 Or x.tpValor = 16 Or x.tpValor = 17 Or x.tpValor = 18) And x.IDEvento = "S2299"
        End Function

        Friend Function EhBaseCalculoS1200(x As S5001RelatorioEsocial) As Boolean
            ' Same test as EhBaseCalculo, narrowed to rows whose IDEvento is exactly "S1200".
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 11 Or x.tpValor = 12 Or x.tpValor = 13 Or x.tpValor = 14 Or x.tpValor = 15 Or x.tpValor = 16 Or x.tpValor = 17 Or x.tpValor = 18) And x.IDEvento = "S1200"
        End Function

        Friend Function EhValorDescontado(x As S5001RelatorioEsocial) As Boolean
            ' Only tpValor 21 marks a discounted-value row.
            Return x.ind13 = linhaFolha.tipo And x.tpValor = 21
        End Function

        Friend Function EhValorDescontadoB(x As S5001RelatorioEsocial) As Boolean
            ' Accepts exactly the same rows as EhValorDescontado.
            Return x.ind13 = linhaFolha.tipo And x.tpValor = 21
        End Function

        Friend Function EhValorDescontadoC(x As S5001RelatorioEsocial) As Boolean
            ' Accepts exactly the same rows as EhValorDescontado.
            Return x.ind13 = linhaFolha.tipo And x.tpValor = 21
        End Function

        Friend Function EhValorDescontadoS2299(x As S5001RelatorioEsocial) As Boolean
            ' Same test as EhValorDescontado, restricted to event "S2299".
            Return x.ind13 = linhaFolha.tipo And x.tpValor = 21 And x.IDEvento = "S2299"
        End Function

        Friend Function EhValorDescontadoS1200(x As S5001RelatorioEsocial) As Boolean
            ' Same test as EhValorDescontado, restricted to event "S1200".
            Return x.ind13 = linhaFolha.tipo And x.tpValor = 21 And x.IDEvento = "S1200"
        End Function

        Friend Function EhValorBeneficio(x As S5001RelatorioEsocial) As Boolean
            ' tpValor 31 or 32 qualifies unless codCateg is 771: a row with tpValor 31 and
            ' codCateg 771 is rejected.
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 32 Or x.tpValor = 31) And x.codCateg <> 771
        End Function

        Friend Function EhValorBeneficioB(x As S5001RelatorioEsocial) As Boolean
            ' Accepts exactly the same rows as EhValorBeneficio.
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 32 Or x.tpValor = 31) And x.codCateg <> 771
        End Function

        Friend Function EhValorBeneficioC(x As S5001RelatorioEsocial) As Boolean
            ' Accepts exactly the same rows as EhValorBeneficio.
            Return x.ind13 = linhaFolha.tipo And (x.tpValor = 32 Or x.tpValor = 31) And x.codCateg <> 771
        End Function
    End Class

End Class
