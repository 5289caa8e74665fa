' Renders a string as black text on a white background and returns the image as PNG bytes. A
' throwaway 1×1 bitmap supplies a Graphics object only for MeasureString. The second bitmap is
' sized from that measurement, and the text is drawn from its top-left corner.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Public Class Drawing

#If Not WinRT Then
	Public Shared Function CreateImageFromText(pText As String, pFontName As String, pFontSize As Single) As Byte()

		Using lTmpFont As New Font(pFontName, pFontSize)
			Dim lBackgroundColor As Color = Color.White
			Dim lFontColor As Color = Color.Black
			Dim lFontSize As SizeF

			' Calculate the required size of the image
			Using lTmpImage As Image = New Bitmap(1, 1)
				Using lGraphics As Graphics = Graphics.FromImage(lTmpImage)
					lFontSize = lGraphics.MeasureString(pText, lTmpFont)
				End Using
			End Using

			' Create a second image with the required size
			Using lImage As Image = New Bitmap(CInt(lFontSize.Width), CInt(lFontSize.Height))
				Using lGraphics As Graphics = Graphics.FromImage(lImage)

					lGraphics.Clear(lBackgroundColor)

					' This gives us clear text
					Using lBrush As Brush = New SolidBrush(lFontColor)
						lGraphics.DrawString(pText, lTmpFont, lBrush, 0, 0)

						Using lMemoryStream As New MemoryStream()
							lImage.Save(lMemoryStream, ImageFormat.Png)
							Return lMemoryStream.ToArray()
						End Using
					End Using
				End Using

			End Using
		End Using
	End Function
#End If

End Class
