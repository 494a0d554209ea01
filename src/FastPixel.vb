Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Reads and writes a bitmap's pixels in memory: Lock copies them out once as 32-bit ARGB, and
''' Unlock(True) copies the changed pixels back.
''' </summary>
Public Class FastPixel
    Private Bmp As Bitmap
    Private BmpData As BitmapData
    Private Pixels() As Integer

    Public Sub New(ByVal bitmap As Bitmap)
        Bmp = bitmap
    End Sub

    Public Sub Lock()
        BmpData = Bmp.LockBits(New Rectangle(0, 0, Bmp.Width, Bmp.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        ReDim Pixels(Bmp.Width * Bmp.Height - 1)
        ' The stride of a 32-bit lock is Width * 4, so the rows are copied out in one go.
        Marshal.Copy(BmpData.Scan0, Pixels, 0, Pixels.Length)
    End Sub

    ''' <summary>
    ''' writeBack False leaves the bitmap as it was before Lock.
    ''' </summary>
    Public Sub Unlock(ByVal writeBack As Boolean)
        If writeBack Then Marshal.Copy(Pixels, 0, BmpData.Scan0, Pixels.Length)
        Bmp.UnlockBits(BmpData)
    End Sub

    Public Function GetPixel(ByVal x As Integer, ByVal y As Integer) As Color
        Return Color.FromArgb(Pixels(y * Bmp.Width + x))
    End Function

    Public Sub SetPixel(ByVal x As Integer, ByVal y As Integer, ByVal color As Color)
        Pixels(y * Bmp.Width + x) = color.ToArgb()
    End Sub
End Class
