Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' An image read from a file, fitted within a Dimensione x Dimensione square keeping its
''' proportions (0 keeps the original size). The file is read into memory and not kept open.
''' An unreadable file leaves Image Nothing and Width and Height 0.
''' </summary>
Public Class ImageClass

    Private ReadOnly _Image As Image
    Private ReadOnly _Formato As ImageFormat

    ''' <param name="Formato">Format used by SaveToFile; Nothing picks it from the file extension.</param>
    Public Sub New(ByVal FileName As String, ByVal Dimensione As Integer, ByVal Formato As ImageFormat)
        _Formato = Formato
        Try
            Using ms As New MemoryStream(File.ReadAllBytes(FileName)), Originale As Image = System.Drawing.Image.FromStream(ms)
                Dim w As Integer = Originale.Width, h As Integer = Originale.Height
                If Dimensione > 0 AndAlso w > 0 AndAlso h > 0 Then
                    Dim Scala As Double = Dimensione / Math.Max(w, h)
                    w = Math.Max(1, CInt(Math.Round(w * Scala)))
                    h = Math.Max(1, CInt(Math.Round(h * Scala)))
                End If
                Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.InterpolationMode = InterpolationMode.HighQualityBicubic
                    g.SmoothingMode = SmoothingMode.HighQuality
                    g.PixelOffsetMode = PixelOffsetMode.HighQuality
                    g.DrawImage(Originale, 0, 0, w, h)
                End Using
                _Image = bmp
            End Using
        Catch ex As Exception
            _Image = Nothing
        End Try
    End Sub

    Public ReadOnly Property Image As Image
        Get
            Return _Image
        End Get
    End Property

    Public ReadOnly Property Width As Integer
        Get
            Return If(_Image Is Nothing, 0, _Image.Width)
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return If(_Image Is Nothing, 0, _Image.Height)
        End Get
    End Property

    ''' <summary>
    ''' Writes the image, replacing any file of that name and creating its folder if missing.
    ''' False when there is no image or the write fails.
    ''' </summary>
    Public Function SaveToFile(ByVal FileName As String) As Boolean
        If _Image Is Nothing Then Return False
        Try
            Dim Cartella As String = Path.GetDirectoryName(Path.GetFullPath(FileName))
            If Not Directory.Exists(Cartella) Then Directory.CreateDirectory(Cartella)
            Dim Formato As ImageFormat = _Formato
            If Formato Is Nothing Then
                Select Case Path.GetExtension(FileName).ToLowerInvariant
                    Case ".jpg", ".jpeg", ".jpe", ".jfif" : Formato = ImageFormat.Jpeg
                    Case ".bmp" : Formato = ImageFormat.Bmp
                    Case ".gif" : Formato = ImageFormat.Gif
                    Case ".tif", ".tiff" : Formato = ImageFormat.Tiff
                    Case Else : Formato = ImageFormat.Png
                End Select
            End If
            If Formato.Equals(ImageFormat.Jpeg) Then
                ' JPEG has no alpha channel: transparent areas are laid on white.
                Using bmp As New Bitmap(_Image.Width, _Image.Height, PixelFormat.Format24bppRgb)
                    Using g As Graphics = Graphics.FromImage(bmp)
                        g.Clear(Color.White)
                        g.DrawImage(_Image, 0, 0, _Image.Width, _Image.Height)
                    End Using
                    bmp.Save(FileName, Formato)
                End Using
            Else
                _Image.Save(FileName, Formato)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
