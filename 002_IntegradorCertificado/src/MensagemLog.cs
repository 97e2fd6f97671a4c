/*
 * Log entry holding a message, an optional CPF/CNPJ stored as empty when null, a construction
 * timestamp and an exception whose presence marks it as a failure.
 */
using System;

public class MensagemLog
{
	public string CpfCnpj;
	public DateTime DataHora;
	public string Mensagem;
	public Exception Ex;
	public bool Lida;

	public bool IsFalha()
	{
		return this.Ex != null;
	}

	public MensagemLog(string mensagem, string cpfCnpj = null, Exception ex = null)
	{
		if (mensagem == null)
		{
			throw new ArgumentException("Deve ser informada uma mensagem.");
		}

		this.CpfCnpj = string.IsNullOrEmpty(cpfCnpj) ? string.Empty : cpfCnpj;
		this.DataHora = DateTime.Now;
		this.Mensagem = mensagem;
		this.Ex = ex;
	}
}
