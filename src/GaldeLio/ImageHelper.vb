Imports GaldeLio.MyriadPlayoutRemote6
Imports System.IO
Imports System.Windows.Media.Imaging
Imports System.Drawing.Imaging

Namespace Global.GaldeLio

    ''' <summary>
    ''' Provides helper methods for working with images, including retrieving image bytes from streams with format conversion support,
    ''' and creating encoders for various image formats.
    ''' </summary>
    ''' <remarks>
    ''' The methods in this class are designed to handle conversion between different image formats and to provide
    ''' efficient byte array extraction for images. This helper is intended to be used in audio playout contexts where image manipulation
    ''' is necessary.
    ''' </remarks>
    Public Module ImageHelper

        ''' <summary>
        ''' Retrieves the bytes of an image from a stream, optionally converting it to a specified format.
        ''' </summary>
        ''' <param name="stream">The stream containing the image data.</param>
        ''' <param name="targetFormat">The desired output image format. If null, returns the original bytes.</param>
        ''' <returns>A byte array containing the image data in the specified format.</returns>
        ''' <exception cref="ArgumentNullException">Thrown when the stream parameter is null.</exception>
        ''' <exception cref="InvalidDataException">Thrown when the stream does not contain valid image data.</exception>
        ''' <remarks>
        ''' This function is designed for scenarios where images need to be extracted and potentially converted between formats.
        ''' </remarks>
        Public Async Function GetImageBytesFromStreamAsync(stream As Stream, Optional targetFormat As ImageFormat = Nothing) As Task(Of Byte())

            ' A stream that cannot seek, such as a network stream, is copied first, so its length
            ' is known and its original bytes can still be returned after decoding.
            If stream IsNot Nothing AndAlso Not stream.CanSeek Then
                Dim seekable As New MemoryStream()
                Await stream.CopyToAsync(seekable).ConfigureAwait(False)
                seekable.Position = 0
                stream = seekable
            End If

            ' OnLoad decodes the whole image while Create runs, so the frames stay usable after
            ' the caller closes the stream. Embedded colour profiles are ignored rather than
            ' applied.
            Dim decoder As BitmapDecoder = BitmapDecoder.Create(stream, BitmapCreateOptions.IgnoreColorProfile, BitmapCacheOption.OnLoad)
            If decoder Is Nothing OrElse decoder.Frames Is Nothing OrElse decoder.Frames.Count = 0 Then
                Throw New InvalidDataException("The file is not a valid image.")
            End If

            Dim firstFrame = decoder.Frames(0)
            ' Frames with zero width or height are rejected as invalid data as well.
            If firstFrame Is Nothing OrElse firstFrame.PixelWidth <= 0 OrElse firstFrame.PixelHeight <= 0 Then
                Throw New InvalidDataException("The file is not a valid image.")
            End If

            ' If no conversion is requested, return original file bytes
            If targetFormat Is Nothing Then
                ' The decoder has read the stream, so rewind it before copying the original bytes
                If stream.CanSeek Then stream.Position = 0
                ' The capacity is clamped because a MemoryStream holds at most Integer.MaxValue
                ' bytes. It only presizes the buffer.
                Using originalUnconverted As New MemoryStream(CInt(Math.Min(stream.Length, Integer.MaxValue)))
                    ' Only the copies await. Decoding and re-encoding run synchronously on the
                    ' calling thread.
                    Await stream.CopyToAsync(originalUnconverted).ConfigureAwait(False)
                    Return originalUnconverted.ToArray()
                End Using
            End If

            ' Create the appropriate encoder for the target image format
            Dim targetEncoder As BitmapEncoder = CreateEncoderFromImageFormat(targetFormat)
            If targetEncoder Is Nothing Then
                Throw New NotSupportedException($"The requested format '{targetFormat?.ToString()}' is not supported.")
            End If

            ' Copy the frames from all frames in the original into the encoder
            For Each eachFrame In decoder.Frames
                ' Every decoded frame is passed on, so GIF and TIFF output keeps all frames of a
                ' multi-frame source. PNG, JPEG and BMP hold one frame, so they take the first.
                If targetEncoder.Frames.Count > 0 AndAlso Not (TypeOf targetEncoder Is GifBitmapEncoder OrElse TypeOf targetEncoder Is TiffBitmapEncoder) Then Exit For
                targetEncoder.Frames.Add(eachFrame)
            Next

            ' Save the frames to the output stream
            Using ms As New MemoryStream()
                targetEncoder.Save(ms)
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>
        ''' Creates a BitmapEncoder instance based on the specified ImageFormat.
        ''' </summary>
        ''' <param name="fmt">The desired image format to encode.</param>
        ''' <returns>A BitmapEncoder instance or Nothing if the format is not supported.</returns>
        Private Function CreateEncoderFromImageFormat(fmt As ImageFormat) As BitmapEncoder
            If fmt Is Nothing Then
                Return Nothing
            End If

            ' Comparing Guids means any ImageFormat instance carrying a known Guid is accepted,
            ' not only the shared static instances.
            Dim fmtGuid As Guid = fmt.Guid
            If fmtGuid = ImageFormat.Png.Guid Then Return New PngBitmapEncoder()
            ' QualityLevel must lie between 1 and 100.
            If fmtGuid = ImageFormat.Jpeg.Guid Then Return New JpegBitmapEncoder() With {.QualityLevel = 90}
            If fmtGuid = ImageFormat.Bmp.Guid Then Return New BmpBitmapEncoder()
            If fmtGuid = ImageFormat.Gif.Guid Then Return New GifBitmapEncoder()
            If fmtGuid = ImageFormat.Tiff.Guid Then Return New TiffBitmapEncoder()
            ' Icon has no encoder here, so asking for it ends in NotSupportedException, the same
            ' as an unknown format.
            If fmtGuid = ImageFormat.Icon.Guid Then Return Nothing ' could add IconBitmapEncoder here but probably not needed

            'Unsupported format, return nothing
            Return Nothing
        End Function
    End Module
End Namespace
