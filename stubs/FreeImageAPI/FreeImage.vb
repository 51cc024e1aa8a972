' Stand-in for the FreeImageAPI .NET wrapper, which no registry here serves: only the
' members that Form1 calls, each handing its work to the native FreeImage library
' (Debian's libfreeimage3). Its namespace FreeImageAPI is this project's root namespace.

Public Enum FREE_IMAGE_FORMAT
    FIF_PNG = 13
End Enum

Public Enum FREE_IMAGE_LOAD_FLAGS
    [DEFAULT] = 0
End Enum

Public Enum FREE_IMAGE_SAVE_FLAGS
    [DEFAULT] = 0
End Enum

' a native FIBITMAP pointer; a value type, so that one never assigned is null
Public Structure FIBITMAP
    Private data As IntPtr

    Public ReadOnly Property IsNull As Boolean
        Get
            Return data = IntPtr.Zero
        End Get
    End Property
End Structure

Public NotInheritable Class FreeImage
    Private Const Native As String = "libfreeimage.so.3"

    ' the native library opens the path itself: GetFullPath maps Form1's backslashes under MONO_IOMAP=all
    Public Shared Function Load(fif As FREE_IMAGE_FORMAT, filename As String, flags As FREE_IMAGE_LOAD_FLAGS) As FIBITMAP
        Return FreeImage_Load(fif, Path.GetFullPath(filename), flags)
    End Function

    Public Shared Function Save(fif As FREE_IMAGE_FORMAT, dib As FIBITMAP, filename As String, flags As FREE_IMAGE_SAVE_FLAGS) As Boolean
        Return FreeImage_Save(fif, dib, Path.GetFullPath(filename), flags)
    End Function

    <DllImport(Native, EntryPoint:="FreeImage_Allocate", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Allocate(width As Integer, height As Integer, bpp As Integer, Optional red_mask As UInteger = 0, Optional green_mask As UInteger = 0, Optional blue_mask As UInteger = 0) As FIBITMAP
    End Function

    <DllImport(Native, EntryPoint:="FreeImage_ConvertTo24Bits", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ConvertTo24Bits(dib As FIBITMAP) As FIBITMAP
    End Function

    <DllImport(Native, EntryPoint:="FreeImage_Paste", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Paste(dst As FIBITMAP, src As FIBITMAP, left As Integer, top As Integer, alpha As Integer) As Boolean
    End Function

    <DllImport(Native, EntryPoint:="FreeImage_Unload", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub Unload(dib As FIBITMAP)
    End Sub

    <DllImport(Native, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function FreeImage_Load(fif As FREE_IMAGE_FORMAT, filename As String, flags As FREE_IMAGE_LOAD_FLAGS) As FIBITMAP
    End Function

    <DllImport(Native, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function FreeImage_Save(fif As FREE_IMAGE_FORMAT, dib As FIBITMAP, filename As String, flags As FREE_IMAGE_SAVE_FLAGS) As Boolean
    End Function
End Class
