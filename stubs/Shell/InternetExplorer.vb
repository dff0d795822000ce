' Stand-in for Internet Explorer's COM object SHDocVw.InternetExplorer, which this machine
' lacks. It drives one IEFrame window of stubs/iexplore.c, whose title is its location.
Imports System.Text

Namespace SHDocVw

    Public Class InternetExplorer

        <DllImport("user32")>
        Private Shared Function GetWindowText(ByVal hWnd As IntPtr, ByVal text As StringBuilder, ByVal size As Integer) As Integer
        End Function

        <DllImport("user32")>
        Private Shared Function SetWindowText(ByVal hWnd As IntPtr, ByVal text As String) As Integer
        End Function

        Public ReadOnly HWND As Integer

        Public Sub New(ByVal hWnd As Integer)
            Me.HWND = hWnd
        End Sub

        Public ReadOnly Property LocationURL As String
            Get
                Dim text As New StringBuilder(4096)
                GetWindowText(New IntPtr(HWND), text, text.Capacity)
                Return text.ToString()
            End Get
        End Property

        ' Navigation here is immediate, so the window is never busy.
        Public ReadOnly Property Busy As Boolean
            Get
                Return False
            End Get
        End Property

        Public Sub Navigate(ByVal url As String)
            SetWindowText(New IntPtr(HWND), url)
        End Sub

        ' The page at LocationURL, fetched anew and decoded with the charset its response names.
        Public ReadOnly Property Document As mshtml.HTMLDocument
            Get
                Dim response = CType(Net.WebRequest.Create(LocationURL).GetResponse(), Net.HttpWebResponse)
                Using reader As New IO.StreamReader(response.GetResponseStream(), Encoding.GetEncoding(response.CharacterSet))
                    Return New mshtml.HTMLDocument(Me, reader.ReadToEnd())
                End Using
            End Get
        End Property

    End Class

End Namespace
