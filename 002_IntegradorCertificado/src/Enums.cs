/// <summary>
/// Two enums: document kinds numbered 1 and 2, and service run states numbered 1 to 4.
/// </summary>
public enum TipoDocumento
{
    NFe = 1,
    CTe = 2
}

public enum StatusServico
{
    ParadoNaoPermitidoIniciar = 1,
    ParadoAguardandoFinalizar = 2,
    ParadoSemExecucao = 3,
    Executando = 4
}
