' Produces an Image of a DWG file's embedded preview. A platform-specific routine draws the
' preview into the window given by Handle, and that window's pixels are then copied into a bitmap
' through GDI. The nested User32 and GDI32 classes hold the Win32 declarations used for the copy.
' Both steps catch and discard exceptions, so a missing file or a failed capture simply yields
' Nothing.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Public Class TORTERIOAcadDwgThumbNail

#Region " PInvoke Declarations to GDI32.dll & User32.dll "
  Private Class User32
    Public Declare Function GetDesktopWindow Lib "user32.dll" Alias "GetDesktopWindow" () As IntPtr
    Public Declare Function GetWindowDC Lib "user32.dll" Alias "GetWindowDC" (ByVal hWnd As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "user32.dll" Alias "ReleaseDC" (ByVal hWnd As IntPtr, ByVal hDC As IntPtr) As IntPtr
    Public Declare Function GetWindowRect Lib "user32.dll" Alias "GetWindowRect" (ByVal hWnd As IntPtr, ByRef rect As RECT) As IntPtr

    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
      Public left, top, right, bottom As Integer
    End Structure
  End Class
  Private Class GDI32
    Public Shared SRCCOPY As Integer = 13369376
    Public Declare Function BitBlt Lib "gdi32.dll" Alias "BitBlt" (ByVal hObject As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hObjectSource As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
    Public Declare Function CreateCompatibleBitmap Lib "gdi32.dll" Alias "CreateCompatibleBitmap" (ByVal hDC As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Public Declare Function CreateCompatibleDC Lib "gdi32.dll" Alias "CreateCompatibleDC" (ByVal hDC As IntPtr) As IntPtr
    Public Declare Function DeleteDC Lib "gdi32.dll" Alias "DeleteDC" (ByVal hDC As IntPtr) As Boolean
    Public Declare Function DeleteObject Lib "gdi32.dll" Alias "DeleteObject" (ByVal hObject As IntPtr) As Boolean
    Public Declare Function SelectObject Lib "gdi32.dll" Alias "SelectObject" (ByVal hDC As IntPtr, ByVal hObject As IntPtr) As IntPtr
  End Class
#End Region

  ''' <summary>
  ''' The result is whatever the window shows after the preview is drawn, so Handle must refer to
  ''' the window that receives the drawing.
  ''' </summary>
  Public Shared Function getThumbNail(ByVal DwgFileName As String, ByRef Handle As IntPtr, Optional ByVal BackGroundCol As Integer = 0) As Image
    Dim aImage As Image = Nothing
    If My.Computer.FileSystem.FileExists(DwgFileName) Then
      Try
        ' The 32-bit or 64-bit entry point is chosen to match the bitness of the running process.
        If TORTERIOAcConn.running32BIT(False) Then
          AcadVersionSpecific.acdbDisplayPreviewFromDwg32(DwgFileName, Handle, BackGroundCol)
        Else
          AcadVersionSpecific.acdbDisplayPreviewFromDwg64(DwgFileName, Handle, BackGroundCol)
        End If
        aImage = CaptureWindow(Handle)
      Catch ex As Exception
      End Try
    End If
    Return aImage
  End Function

  ''' <summary>
  ''' Copies the whole window, frame included, because GetWindowDC and GetWindowRect both cover the
  ''' full window rather than only its client area.
  ''' </summary>
  Private Shared Function CaptureWindow(ByVal handle As IntPtr) As Image
    Dim aImage As Image = Nothing
    Try
      Dim hdcSource As IntPtr = User32.GetWindowDC(handle)

      Dim rc As New User32.RECT
      User32.GetWindowRect(handle, rc)
      ' Window rectangle (100,50)-(400,250) gives a 300 x 200 bitmap.
      Dim width As Integer = rc.right - rc.left
      Dim height As Integer = rc.bottom - rc.top

      ' An off-screen DC holding a bitmap compatible with the window's DC receives the BitBlt
      ' copy.
      Dim hdcDest As IntPtr = GDI32.CreateCompatibleDC(hdcSource)
      Dim hBitmap As IntPtr = GDI32.CreateCompatibleBitmap(hdcSource, width, height)
      Dim hOld As IntPtr = GDI32.SelectObject(hdcDest, hBitmap)
      GDI32.BitBlt(hdcDest, 0, 0, width, height, hdcSource, 0, 0, GDI32.SRCCOPY)
      ' The previous object is selected back before DeleteDC so the bitmap is no longer selected
      ' into a DC when it is converted and deleted.
      GDI32.SelectObject(hdcDest, hOld)
      GDI32.DeleteDC(hdcDest)
      User32.ReleaseDC(handle, hdcSource)
      ' FromHbitmap makes a managed copy, which allows the GDI bitmap to be deleted right after.
      aImage = Image.FromHbitmap(hBitmap)
      GDI32.DeleteObject(hBitmap)
    Catch ex As Exception
    End Try
    Return aImage
  End Function


End Class
