Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace Utilidades

    Public Class Xml

        ''' <summary>
        ''' Grava o documento no caminho informado, criando a pasta quando não existir.
        ''' </summary>
        ''' <returns>Verdadeiro quando o arquivo foi gravado.</returns>
        Public Shared Function SalvarArquivo(xmlDoc As XmlDocument, caminho As String) As Boolean
            Try
                Dim pasta = Path.GetDirectoryName(Path.GetFullPath(caminho))
                If Not Directory.Exists(pasta) Then Directory.CreateDirectory(pasta)
                xmlDoc.Save(caminho)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Serializa um objeto em XML (UTF-8).
        ''' </summary>
        Friend Shared Function Serializar(Of T)(obj As T) As String
            Using ms As New MemoryStream
                Using w = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                    Call New XmlSerializer(GetType(T)).Serialize(w, obj)
                End Using
                Return Encoding.UTF8.GetString(ms.ToArray())
            End Using
        End Function

    End Class

End Namespace
