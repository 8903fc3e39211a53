Imports System.Drawing
Imports BRIDATOR.Utilities
Imports VELTADOR.Storage
Imports System.IO
Imports Microsoft.VisualBasic
Imports BRIDATOR.Data.DataSets.Extensions

Public Class Pictures

#Region "Formatting Utilities"


#Region "Public Functions"

	''' <summary> Computes a picture as requested</summary>
	''' <param name="original">
	'''   <see cref="Byte">Byte() array</see> representing the original picture
	''' </param>
	''' <param name="pictureFormat">
	'''   <see cref="string" /> the extension for the picture format (e.g. jpg,png,gif)
	''' </param>
	''' <param name="width">
	'''   <see cref="Integer" /> the maximum width of the new picture
	''' </param>
	''' <param name="height">
	'''   <see cref="Integer" /> the maximum height of the new picture
	''' </param>
	''' <returns>A computed Byte()</returns>
	''' <remarks>If the given width or height are lower or equal to zero, then the original width or height are used accordingly</remarks>
	Friend Shared Function GetSizedPictureMaintainRatio(original As Byte(), pictureFormat As String, width As Integer, height As Integer _
												 ) As Byte()
		Dim originalStream As MemoryStream = Nothing
		Dim computed As Byte() = Nothing
		Dim imageFormat As Imaging.ImageFormat
		' A null format throws here, before any stream is opened. An unrecognised extension
		' falls through to JPEG.
		Select Case pictureFormat.ToLowerInvariant()
			Case "bmp"
				imageFormat = Imaging.ImageFormat.Bmp
			Case "jpg", "jpeg"
				imageFormat = Imaging.ImageFormat.Jpeg
			Case "emf"
				imageFormat = Imaging.ImageFormat.Emf
			Case "exif"
				imageFormat = Imaging.ImageFormat.Exif
			Case "gif"
				imageFormat = Imaging.ImageFormat.Gif
			Case "ico", "icon"
				imageFormat = Imaging.ImageFormat.Icon
			Case "png"
				imageFormat = Imaging.ImageFormat.Png
			Case "tif", "tiff"
				imageFormat = Imaging.ImageFormat.Tiff
			Case "wmf"
				imageFormat = Imaging.ImageFormat.Wmf
			Case Else
				imageFormat = Imaging.ImageFormat.Jpeg
		End Select
		Try

			If original IsNot Nothing Then
				originalStream = New MemoryStream(original)
				originalStream.Position = 0
			End If
			Dim originalImage As Image = Nothing
			Try
				' Bytes that cannot be decoded get the default avatar, the same as a missing
				' picture.
				If originalStream IsNot Nothing Then
					Try
						originalImage = Image.FromStream(originalStream)
					Catch
						originalImage = Storage.Resources.GetResourceImage("NoAvatar")
					End Try
				Else
					originalImage = Storage.Resources.GetResourceImage("NoAvatar")
				End If
				' A box side of zero or less takes the source's own size, so 0 by 0 returns
				' the picture at its original size.
				If width <= 0 Then width = originalImage.Width
				If height <= 0 Then height = originalImage.Height
				Dim ratio As Single
				Dim ratioHeight As Single
				Dim scaledWidth As Integer
				Dim scaledHeight As Integer
				' Only the side with the smaller box-to-source ratio is fitted to the box, and the
				' other follows the ratio. Example: 400x200 into 100x100 gives a ratio of 0.25 and a 100x50
				' picture.
				If CSng(width) / CSng(originalImage.Width) <= CSng(height) / CSng(originalImage.Height) Then


					scaledWidth = width
					ratio = CSng(width) / CSng(originalImage.Width)
					scaledHeight = Convert.ToInt32(originalImage.Height * ratio)
				Else
					scaledHeight = height
					ratioHeight = CSng(height) / CSng(originalImage.Height)
					scaledWidth = Convert.ToInt32(originalImage.Width * ratioHeight)
				End If
				' The canvas always has the requested size, and any part the picture does not
				' cover stays white.
				Using bmp As Image = New Bitmap(width, height)
					Using g As Graphics = Graphics.FromImage(bmp)
						g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
						g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
						g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
						Dim rectangle As New Rectangle(0, 0, width, height)
						g.DrawRectangle(Pens.White, rectangle)
						g.FillRectangle(Brushes.White, rectangle)
						' Integer division centres the picture. With 100x50 in 100x100, startY
						' is 25. An odd leftover pixel goes to the right or bottom.
						Dim startX As Integer = (width - scaledWidth) \ 2
						Dim startY As Integer = (height - scaledHeight) \ 2
						rectangle = New Rectangle(startX, startY, scaledWidth, scaledHeight)
						g.DrawImage(originalImage, rectangle)
						Using memoryStream As New MemoryStream()
							memoryStream.Position = 0
							bmp.Save(memoryStream, imageFormat)
							memoryStream.Position = 0
							' VB arrays are sized by upper index, hence length minus one.
							ReDim computed(Convert.ToInt32(memoryStream.Length) - 1)
							memoryStream.Read(computed, 0, Convert.ToInt32(memoryStream.Length))
						End Using
					End Using
				End Using
			Finally
				If originalImage IsNot Nothing Then
					originalImage.Dispose()
				End If
			End Try
		Finally
			' The stream is closed only after the image is disposed, because an image from
			' Image.FromStream needs its stream open for its lifetime.
			If originalStream IsNot Nothing Then
				originalStream.Close()
				originalStream.Dispose()
			End If
		End Try
		Return computed
	End Function

#End Region

#End Region

End Class
