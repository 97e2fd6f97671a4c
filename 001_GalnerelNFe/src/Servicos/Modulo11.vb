Namespace Servicos
Public Class Modulo11
  Public Function DigitoVerificador(ByVal chave As String) As Integer
    If chave Is Nothing Then Return -1
    ' From the end, so removing a non-digit leaves the positions still to visit in place.
    For i As Integer = chave.Length - 1 To 0 Step -1
      If Not IsNumeric(chave(i)) Then
        chave = chave.Remove(i, 1)
      End If
    Next
    If chave.Length = 0 Then Return -1
    Dim soma As Integer = Nothing
    Dim mult As Integer = Nothing
    mult = 2

    ' Weights run 2 to 9 from the rightmost digit, then restart at 2.
    For i As Integer = chave.Length - 1 To 0 Step -1
      soma += Integer.Parse(chave(i)) * mult
      mult += 1
      If mult = 10 Then
        mult = 2
      End If
    Next

    ' Remainders 0 and 1 give digit 0. Example: key "1" sums to 2, so the digit is 11 - 2 = 9.
    If ((soma Mod 11) <= 1) Then
      Return 0
    End If

    Return 11 - (soma Mod 11)
  End Function
End Class
End Namespace
