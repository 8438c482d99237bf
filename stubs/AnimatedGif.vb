' Stand-in for KGySoft.Drawing's ImageExtensions.SaveAsAnimatedGif, which the registry here does
' not serve: SixLabors.ImageSharp 2.1.13 writes the GIF.
Imports System.IO
Imports SixLabors.ImageSharp.Formats.Gif
Imports SixLabors.ImageSharp.PixelFormats

Namespace KGySoft.Drawing

    Public Module ImageExtensions

        ''' <summary>
        ''' Writes one frame per image, each shown for its delay, looping forever.
        ''' </summary>
        Public Sub SaveAsAnimatedGif(ByVal images As Image(), ByVal fileName As String, ByVal delays As TimeSpan())
            Dim gif As SixLabors.ImageSharp.Image(Of Rgba32) = Nothing
            For loop1 As Integer = 0 To images.Length - 1
                Dim png As New MemoryStream
                images(loop1).Save(png, Imaging.ImageFormat.Png)
                png.Position = 0
                Dim frame As SixLabors.ImageSharp.Image(Of Rgba32) = SixLabors.ImageSharp.Image.Load(Of Rgba32)(png)
                SixLabors.ImageSharp.MetadataExtensions.GetGifMetadata(frame.Frames.RootFrame.Metadata).FrameDelay = CInt(delays(loop1).TotalMilliseconds / 10)
                If gif Is Nothing Then
                    gif = frame
                Else
                    gif.Frames.AddFrame(frame.Frames.RootFrame)
                    frame.Dispose()
                End If
            Next loop1
            SixLabors.ImageSharp.MetadataExtensions.GetGifMetadata(gif.Metadata).RepeatCount = 0
            SixLabors.ImageSharp.ImageExtensions.Save(gif, fileName, New GifEncoder)
            gif.Dispose()
        End Sub

    End Module

End Namespace
