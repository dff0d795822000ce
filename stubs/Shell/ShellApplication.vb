' Stand-in for the Windows Shell's COM object "Shell.Application", which this machine lacks:
' CreateObject("Shell.Application") finds this class by its ProgId. Its Windows are the
' Internet Explorer stand-in windows (class IEFrame, see stubs/iexplore.c).
<ProgId("Shell.Application")>
Public Class ShellApplication

    <DllImport("user32")>
    Friend Shared Function FindWindowEx(ByVal parent As IntPtr, ByVal after As IntPtr, ByVal className As String, ByVal title As String) As IntPtr
    End Function

    Public ReadOnly Property Windows As List(Of SHDocVw.InternetExplorer)
        Get
            Dim list As New List(Of SHDocVw.InternetExplorer)
            Dim h As IntPtr = FindWindowEx(IntPtr.Zero, IntPtr.Zero, "IEFrame", Nothing)
            While Not h.Equals(IntPtr.Zero)
                list.Add(New SHDocVw.InternetExplorer(h.ToInt32()))
                h = FindWindowEx(IntPtr.Zero, h, "IEFrame", Nothing)
            End While
            Return list
        End Get
    End Property

End Class
