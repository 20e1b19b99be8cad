' Stand-in for the maker's library dordaTo.PDF.Common: the watermark settings of a collector and
' the watermarker that stamps a text on every page of a PDF, over iTextSharp.LGPLv2.Core.
Imports System.IO
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Namespace dordaTo.PDF.Common
    <Serializable()>
    Public Class SDWatermarker
        Public Property SDExtensions As New List(Of dordaTo.Common.Settings.Extension)
        Public Property ParentPropertyConditionLists As New List(Of dordaTo.Vault.Common.PropertyConditionList)
        Public Property NSchema As String
        Public Property FontSize As Single = 40
        Public Property TextUnderContent As Boolean
        ''' <summary>An HTML colour, such as "Red" or "#FF0000".</summary>
        Public Property FontColor As String = "Red"
        ''' <summary>One of the standard PDF fonts, such as "Helvetica".</summary>
        Public Property Font As String = BaseFont.HELVETICA
        Public Property Opacity As Single = 0.5
        Public Property Angle As Single = 45
    End Class

    Public Class PDFWaterMarker
        Public Shared Property FontSize As Single
        Public Shared Property TextUnderContent As Boolean
        Public Shared Property FontColor As String
        Public Shared Property Font As String
        Public Shared Property Opacity As Single
        Public Shared Property Angle As Single

        ''' <summary>The PDF with the text stamped across the middle of every page, or Nothing for a file that is no PDF.</summary>
        Public Shared Function WriteToPdf(file As FileInfo, text As String) As Byte()
            If Not file.Extension.Equals(".pdf", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Dim reader As New PdfReader(file.FullName)
            Using output As New MemoryStream
                Dim stamper As New PdfStamper(reader, output)
                Dim color = Drawing.ColorTranslator.FromHtml(FontColor)
                Dim textFont = BaseFont.CreateFont(Font, BaseFont.CP1252, BaseFont.NOT_EMBEDDED)
                For page = 1 To reader.NumberOfPages
                    Dim size = reader.GetPageSize(page)
                    Dim content = If(TextUnderContent, stamper.GetUnderContent(page), stamper.GetOverContent(page))
                    content.SaveState()
                    content.SetGState(New PdfGState With {.FillOpacity = Opacity})
                    content.BeginText()
                    content.SetFontAndSize(textFont, FontSize)
                    content.SetColorFill(New BaseColor(color.R, color.G, color.B))
                    content.ShowTextAligned(Element.ALIGN_CENTER, text, size.Width / 2, size.Height / 2, Angle)
                    content.EndText()
                    content.RestoreState()
                Next
                stamper.Close()
                reader.Close()
                Return output.ToArray
            End Using
        End Function
    End Class
End Namespace
