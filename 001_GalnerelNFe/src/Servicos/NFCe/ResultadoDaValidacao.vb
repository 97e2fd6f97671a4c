' Holds a validation outcome: three failure flags for reading, schema and rule errors, plus a list
' of error/solution pairs. Valido is derived from the flags alone, so adding messages does not
' mark a result invalid.
Namespace Servicos.NFCe
Public Class ResultadoDaValidacao

	''' <summary>
	''' Starts with an empty container so callers can Add without a null check, although the setter
	''' can still assign Nothing.
	''' </summary>
	Public Sub New()
		MensagensDeErro = New MensagensDeErro
	End Sub

    Private _ErroDeRegras As Boolean
	Public Property ErroDeRegras As Boolean
		Get
			Return _ErroDeRegras
		End Get
		Set
			_ErroDeRegras = Value
		End Set
	End Property

	Private _ErroDeSchema As Boolean
	Public Property ErroDeSchema As Boolean
		Get
			Return _ErroDeSchema
		End Get
		Set
			_ErroDeSchema = Value
		End Set
	End Property

	Private _ErroDeLeitura As Boolean
	Public Property ErroDeLeitura As Boolean
		Get
			Return _ErroDeLeitura
		End Get
		Set
			_ErroDeLeitura = Value
		End Set
	End Property

	Private _MensagensDeErro As MensagensDeErro
	Public Property MensagensDeErro As MensagensDeErro
		Get
			Return _MensagensDeErro
		End Get
		Set
			_MensagensDeErro = Value
		End Set
	End Property

	''' <summary>
	''' True only when none of the three flags is set.
	''' </summary>
	Public ReadOnly Property Valido As Boolean
		Get
			Return Not ErroDeLeitura AndAlso Not ErroDeSchema AndAlso Not ErroDeRegras
		End Get
	End Property

End Class

Public Class MensagensDeErro
	Private _ErrosESolucoes As List(Of ErroESolucao)
	Public Property ErrosESolucoes As List(Of ErroESolucao)
		Get
			Return _ErrosESolucoes
		End Get
		Set
			_ErrosESolucoes = Value
		End Set
	End Property

	Public Sub New()
		ErrosESolucoes = New List(Of ErroESolucao)
	End Sub

	Public Sub Add(erro As String, solucao As String)
		ErrosESolucoes.Add(New ErroESolucao With {.Erro = erro, .Solucao = solucao})
	End Sub

	''' <summary>
	''' Declared without As, so it returns Object. One pair ("A","B") gives "A" CRLF "B" CRLF CRLF,
	''' and an empty list gives an empty string.
	''' </summary>
	Public ReadOnly Property ErrosESolucoesToString()

		Get
			Dim resultado As String = String.Empty
			For Each erroESolucao As ErroESolucao In ErrosESolucoes

				resultado &= erroESolucao.Erro & vbNewLine
				resultado &= erroESolucao.Solucao & vbNewLine
				resultado &= vbNewLine

			Next
			Return resultado
		End Get
	End Property
End Class

Public Class ErroESolucao

	Private _Erro As String
	Public Property Erro As String
		Get
			Return _Erro
		End Get
		Set
			_Erro = Value
		End Set
	End Property

	Private _Solucao As String
	Public Property Solucao As String
		Get
			Return _Solucao
		End Get
		Set
			_Solucao = Value
		End Set
	End Property

End Class
End Namespace
