''' <summary>
''' Conversions between WPF bitmaps and GDI+ bitmaps, each made through an image stream.
''' </summary>
Module modBitmap

	Public Function GetBitmapFromBitmapSource(Source As BitmapSource) As System.Drawing.Bitmap

		Using stream As New IO.MemoryStream()
			' PNG keeps the alpha channel of the source.
			Dim encoder As New PngBitmapEncoder()
			encoder.Frames.Add(BitmapFrame.Create(Source))
			encoder.Save(stream)

			' GDI+ needs the stream for the bitmap's whole life, so a copy is returned that
			' outlives it.
			Using streamBitmap As New System.Drawing.Bitmap(stream)
				Return New System.Drawing.Bitmap(streamBitmap)
			End Using
		End Using

	End Function

	Public Function GetBitmapImageFromBitmap(Bitmap As System.Drawing.Bitmap) As BitmapImage

		Using stream As New IO.MemoryStream()
			Bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
			stream.Seek(0, IO.SeekOrigin.Begin)

			Dim image As New BitmapImage()
			image.BeginInit()
			' OnLoad reads the whole stream now, so it can be closed when this returns.
			image.CacheOption = BitmapCacheOption.OnLoad
			image.StreamSource = stream
			image.EndInit()
			Return image
		End Using

	End Function

End Module
