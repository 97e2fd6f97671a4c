Imports Galnerel.NFe.Servicos

Public Class Modulo11Testes

    <Fact>
    Public Sub DigitoVerificadorDaChave()
        Dim m As New Modulo11
        ' Soma ponderada com resto 10: dígito 11 - 10 = 1.
        Assert.Equal(1, m.DigitoVerificador("4119051234567800019555001000000001100000001"))
        ' Resto 1 (e resto 0) dá dígito 0.
        Assert.Equal(0, m.DigitoVerificador("4119051234567800019555001000000001100000002"))
        ' Separadores não numéricos são ignorados.
        Assert.Equal(1, m.DigitoVerificador("4119.0512.3456.7800.0195.5500.1000.0000.0110.0000.001"))
    End Sub

End Class
