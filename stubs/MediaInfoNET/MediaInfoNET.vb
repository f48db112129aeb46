' Stand-in for the MediaInfoNET library, which no registry serves. It holds only the members that
' MMain's GetMediaInfo calls and reads real values through Debian's libmediainfo (libmediainfo0v5).
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Namespace MediaInfoNET

    Friend Module NativeMethods
        Public Const LibName As String = "libmediainfo.so.0"
        <DllImport(LibName)> Public Function MediaInfoA_New() As IntPtr
        End Function
        <DllImport(LibName)> Public Sub MediaInfoA_Delete(handle As IntPtr)
        End Sub
        <DllImport(LibName)> Public Function MediaInfoA_Option(handle As IntPtr, opt As String, value As String) As IntPtr
        End Function
        <DllImport(LibName)> Public Function MediaInfoA_Open(handle As IntPtr, fileName As String) As IntPtr
        End Function
        <DllImport(LibName)> Public Function MediaInfoA_Count_Get(handle As IntPtr, kind As IntPtr, number As IntPtr) As IntPtr
        End Function
        <DllImport(LibName)> Public Function MediaInfoA_Get(handle As IntPtr, kind As IntPtr, number As IntPtr, parameter As String, infoKind As IntPtr, searchKind As IntPtr) As IntPtr
        End Function

        ' Stream kinds of libmediainfo: 0 general, 2 audio. Info kind 1 is the value's text.
        Public Function GetValue(handle As IntPtr, kind As Integer, number As Integer, parameter As String) As String
            Dim result As IntPtr = MediaInfoA_Get(handle, New IntPtr(kind), New IntPtr(number), parameter, New IntPtr(1), IntPtr.Zero)
            If result = IntPtr.Zero Then Return ""
            Return Marshal.PtrToStringAnsi(result)
        End Function
    End Module

    Public Class MediaFile
        Public ReadOnly General As MediaInfo_Stream_General
        ''' <summary>One entry per audio stream, in file order.</summary>
        Public ReadOnly Audio As New List(Of MediaInfo_Stream_Audio)

        Public Sub New(fileName As String)
            Dim handle As IntPtr = MediaInfoA_New()
            Try
                MediaInfoA_Option(handle, "CharSet", "UTF-8")
                MediaInfoA_Open(handle, fileName)
                General = New MediaInfo_Stream_General(handle)
                For n As Integer = 0 To MediaInfoA_Count_Get(handle, New IntPtr(2), New IntPtr(-1)).ToInt32 - 1
                    Audio.Add(New MediaInfo_Stream_Audio(handle, n))
                Next
            Finally
                MediaInfoA_Delete(handle)
            End Try
        End Sub
    End Class

    Public Class MediaInfo_Stream_General
        Public ReadOnly DurationMillis As Long
        ''' <summary>HH:MM:SS.mmm, e.g. "01:59:58.120".</summary>
        Public ReadOnly DurationStringAccurate As String

        Friend Sub New(handle As IntPtr)
            Dim duration As Double
            Double.TryParse(GetValue(handle, 0, 0, "Duration"), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, duration)
            DurationMillis = CLng(Math.Round(duration))
            DurationStringAccurate = TimeSpan.FromMilliseconds(DurationMillis).ToString("hh\:mm\:ss\.fff")
        End Sub
    End Class

    Public Class MediaInfo_Stream_Audio
        Private ReadOnly Language As String

        Friend Sub New(handle As IntPtr, number As Integer)
            Language = GetValue(handle, 2, number, "Language")
        End Sub

        ''' <summary>Only "Language" is read, e.g. "de"; any other name gives "".</summary>
        Public Function GetProperty(name As String) As String
            If name = "Language" Then Return Language
            Return ""
        End Function
    End Class

End Namespace
