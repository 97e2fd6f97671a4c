' Draws the MarcaAgua text as a watermark at the start of each PDF page. iTextSharp calls
' OnStartPage as every page begins, and when MarcaAgua is not blank the text is written in red 15
' pt Helvetica, centered on point (43, 200) and rotated 45 degrees.
Imports iTextSharp.text
Imports iTextSharp.text.pdf
Imports Galnerel.NFe.Nota200

Namespace Servicos

    Public Class DanfeEvents
        Inherits PdfPageEventHelper
        Private _MarcaAgua As String

        Public Property MarcaAgua As String
            Get
                Return _MarcaAgua
            End Get
            Set(ByVal value As String)
                _MarcaAgua = value
            End Set
        End Property

        Public Overrides Sub OnStartPage(ByVal writer As PdfWriter, ByVal document As Document)
            MyBase.OnStartPage(writer, document)

            If Not String.IsNullOrWhiteSpace(MarcaAgua) Then
                Dim tamanhoFonte As Single = 15.0F
                Dim x As Single = 43.0F
                Dim y As Single = 200.0F
                Dim rotacao As Single = 45.0F
                Try
                    ' DirectContentUnder is the layer beneath the page's normal content, so text
                    ' and tables drawn later cover the watermark.
                    Dim cb As PdfContentByte = writer.DirectContentUnder
                    Dim bf As BaseFont = BaseFont.CreateFont(BaseFont.HELVETICA, BaseFont.CP1252, BaseFont.EMBEDDED)
                    cb.BeginText()
                    cb.SetColorFill(BaseColor.RED)
                    cb.SetFontAndSize(bf, tamanhoFonte)
                    cb.ShowTextAligned(PdfContentByte.ALIGN_CENTER, MarcaAgua, x, y, rotacao)
                    cb.EndText()
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message)
                End Try
            End If
        End Sub
    End Class


End Namespace
