' Stand-in for the MediaInfo wrapper class that ships with the Windows MediaInfo.dll: the members
' nfo4MPv3 calls, handing on to Debian's libmediainfo.so.0 through its MediaInfoA_* functions.
Imports System.Runtime.InteropServices

Public Class MediaInfo

    Public Enum StreamKind
        General
        Video
        Audio
        Text
        Other
        Image
        Menu
    End Enum

    Public Enum InfoKind
        Name
        Text
        Measure
        Options
        NameText
        MeasureText
        Info
        HowTo
    End Enum

    Private Const Library As String = "libmediainfo.so.0"
    <DllImport(Library)> Private Shared Function MediaInfoA_New() As IntPtr
    End Function
    <DllImport(Library)> Private Shared Sub MediaInfoA_Delete(handle As IntPtr)
    End Sub
    <DllImport(Library)> Private Shared Function MediaInfoA_Open(handle As IntPtr, <MarshalAs(UnmanagedType.LPStr)> fileName As String) As UIntPtr
    End Function
    <DllImport(Library)> Private Shared Sub MediaInfoA_Close(handle As IntPtr)
    End Sub
    <DllImport(Library)> Private Shared Function MediaInfoA_Inform(handle As IntPtr, reserved As UIntPtr) As IntPtr
    End Function
    <DllImport(Library)> Private Shared Function MediaInfoA_Get(handle As IntPtr, streamKind As UIntPtr, streamNumber As UIntPtr, <MarshalAs(UnmanagedType.LPStr)> parameter As String, kindOfInfo As UIntPtr, kindOfSearch As UIntPtr) As IntPtr
    End Function
    <DllImport(Library)> Private Shared Function MediaInfoA_Count_Get(handle As IntPtr, streamKind As UIntPtr, streamNumber As IntPtr) As UIntPtr
    End Function

    Private ReadOnly Handle As IntPtr = MediaInfoA_New()

    ''' <summary>
    ''' 1 when the file could be read, 0 otherwise.
    ''' </summary>
    Public Function Open(fileName As String) As Integer
        Return CInt(MediaInfoA_Open(Handle, fileName).ToUInt32)
    End Function

    Public Function Inform() As String
        Return Marshal.PtrToStringAnsi(MediaInfoA_Inform(Handle, UIntPtr.Zero))
    End Function

    Public Function Get_(kind As StreamKind, streamNumber As Integer, parameter As String, Optional kindOfInfo As InfoKind = InfoKind.Text, Optional kindOfSearch As InfoKind = InfoKind.Name) As String
        Return Marshal.PtrToStringAnsi(MediaInfoA_Get(Handle, New UIntPtr(CUInt(kind)), New UIntPtr(CUInt(streamNumber)), parameter, New UIntPtr(CUInt(kindOfInfo)), New UIntPtr(CUInt(kindOfSearch))))
    End Function

    ''' <summary>
    ''' The number of streams of the kind, or with a stream number the number of its fields.
    ''' </summary>
    Public Function Count_Get(kind As StreamKind, Optional streamNumber As Integer = -1) As Integer
        Return CInt(MediaInfoA_Count_Get(Handle, New UIntPtr(CUInt(kind)), New IntPtr(streamNumber)).ToUInt32)
    End Function

    ''' <summary>
    ''' The file is closed and the handle freed only here, when the object is finalized. The
    ''' library's wrapper also has a Close method, which this stub lacks, so an opened file stays
    ''' held until the garbage collector runs.
    ''' </summary>
    Protected Overrides Sub Finalize()
        MediaInfoA_Close(Handle)
        MediaInfoA_Delete(Handle)
        MyBase.Finalize()
    End Sub
End Class
