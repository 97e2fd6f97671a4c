/*
 * Checks that the user list in Globais survives a save and reload through ServicoConfiguracao,
 * field by field and including the due date. It also checks that removing a CPF/CNPJ that is not
 * in the list returns false and leaves the list as it was. Each instance points the process's
 * current directory at a new empty temporary folder. The assembly-wide CollectionBehavior turns
 * off parallel test runs, so tests that share Globais and the current directory never overlap.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public class ServicoConfiguracaoTestes
{
    public ServicoConfiguracaoTestes()
    {
        Environment.CurrentDirectory = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName;
    }

    [Fact]
    public void SalvarECarregarUtilizadores()
    {
        // The 58 seconds and the second user's date 40 days earlier make the two due dates differ,
        // so the asserts catch a swap or a lost time of day. Assert.Equal on DateTime compares
        // ticks, so the reload must keep the exact value.
        var vencimento = new DateTime(2030, 12, 31, 23, 59, 58);
        Globais.Utilizadores = new List<Utilizador>
        {
            new Utilizador { CpfCnpj = "12345678000195", ChaveIntegrador = "CHAVE-1", SerialCertificado = "0A1B", NomeCertificado = "EMPRESA TESTE LTDA", DataHoraVencimento = vencimento },
            new Utilizador { CpfCnpj = "12345678909", ChaveIntegrador = "CHAVE-2", SerialCertificado = "0C2D", NomeCertificado = "PESSOA TESTE", DataHoraVencimento = vencimento.AddDays(-40) },
        };
        ServicoConfiguracao.SalvarUtilizadores();

        // The list is emptied before loading, so the count of 2 can only come from the saved data.
        Globais.Utilizadores = new List<Utilizador>();
        ServicoConfiguracao.CarregarUtilizadores();

        Assert.Equal(2, Globais.Utilizadores.Count);
        Assert.Equal(new[] { "12345678000195", "CHAVE-1", "0A1B", "EMPRESA TESTE LTDA" }, new[] { Globais.Utilizadores[0].CpfCnpj, Globais.Utilizadores[0].ChaveIntegrador, Globais.Utilizadores[0].SerialCertificado, Globais.Utilizadores[0].NomeCertificado });
        Assert.Equal(vencimento, Globais.Utilizadores[0].DataHoraVencimento);
        Assert.Equal(vencimento.AddDays(-40), Globais.Utilizadores[1].DataHoraVencimento);
        Assert.Equal("PESSOA TESTE", Globais.Utilizadores[1].NomeCertificado);

        // No saved user has this CPF, so nothing is removed.
        Assert.False(ServicoConfiguracao.RemoverUtilizador("00000000000"));
        Assert.Equal(2, Globais.Utilizadores.Count);
    }
}
