' Stand-in for the Limilabs barcode library: plain, it draws the code's characters as simple bars
' (one narrow/wide pattern per character, not a real symbology) with the number written under them.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace Limilabs.Barcode

    Public Enum Symbology
        Code128
        EAN8
        EAN13
    End Enum

    Public Enum ImageType
        Png
        Jpeg
        Bmp
    End Enum

    Public Class BarcodeFactory
        Public Shared Function GetBarcode(ByVal symbology As Symbology) As BaseBarcode
            Return New BaseBarcode(symbology)
        End Function
    End Class

    Public Class BaseBarcode
        Public ReadOnly Property Symbology As Symbology
        Public Property Number As String = ""
        ''' <summary>
        ''' Render never reads ChecksumAdd, so this stub appends no check digit, whereas the library
        ''' adds one to the number when this is set.
        ''' </summary>
        Public Property ChecksumAdd As Boolean
        Public Property IsNumberVisible As Boolean = True
        Public Property ForeColor As Color = Color.Black
        Public Property Height As Integer = 30
        Public Property FontHeight As Single = 0.3
        Public Property NarrowBarWidth As Integer = 1

        Public Sub New(ByVal symbology As Symbology)
            _Symbology = symbology
        End Sub

        ''' <summary>Each character gives 4 bars whose widths (1 or 2 narrow units) follow the low bits of its code.</summary>
        Public Function Render(ByVal type As ImageType, ByVal dpiX As Integer, ByVal dpiY As Integer) As Byte()
            Dim unit As Integer = Math.Max(1, NarrowBarWidth)
            Dim textH As Integer = If(IsNumberVisible, Math.Max(10, CInt(Height * FontHeight)), 0)
            Dim w As Integer = (Number.Length * 12 + 20) * unit
            Using bmp As New Bitmap(w, Math.Max(1, Height) + textH)
                bmp.SetResolution(dpiX, dpiY)
                Using g As Graphics = Graphics.FromImage(bmp), br As New SolidBrush(ForeColor)
                    g.Clear(Color.White)
                    Dim x As Integer = 10 * unit
                    For Each ch As Char In Number
                        Dim code As Integer = AscW(ch)
                        For b As Integer = 0 To 3
                            Dim bw As Integer = If((code >> b And 1) = 1, 2, 1) * unit
                            g.FillRectangle(br, x, 0, bw, Height)
                            x += bw + unit
                        Next
                    Next
                    If IsNumberVisible Then
                        Using f As New Font(FontFamily.GenericSansSerif, textH * 0.7F, GraphicsUnit.Pixel)
                            g.DrawString(Number, f, br, 10 * unit, Height)
                        End Using
                    End If
                End Using
                Using ms As New MemoryStream
                    bmp.Save(ms, If(type = ImageType.Jpeg, ImageFormat.Jpeg, If(type = ImageType.Bmp, ImageFormat.Bmp, ImageFormat.Png)))
                    Return ms.ToArray()
                End Using
            End Using
        End Function
    End Class

End Namespace
