' Stand-in for the drive and folder lists of the Visual Basic 6.0 compatibility library
' (Microsoft.VisualBasic.Compatibility.VB6 DriveListBox and DirListBox). Under Mono the only
' drive is the root "/".
Option Strict Off
Imports System.IO

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class DriveListBox
        Inherits ComboBox

        Public Sub New()
            DropDownStyle = ComboBoxStyle.DropDownList
            Items.Add("/")
            SelectedIndex = 0
        End Sub

        ' Setting a path picks the drive it starts with; an unknown drive is error 68.
        Public Property Drive As String
            Get
                Return Text
            End Get
            Set(ByVal value As String)
                Dim i As Integer = Items.IndexOf(Strings.Left(value, 1))
                If i < 0 Then Err.Raise(68)
                SelectedIndex = i
            End Set
        End Property
    End Class

    ' Lists the subfolders of Path; Change is raised when Path changes.
    Public Class DirListBox
        Inherits ListBox

        Private dirPath As String

        Public Event Change As EventHandler

        Public Sub New()
            Path = CurDir()
        End Sub

        Public Property Path As String
            Get
                Return dirPath
            End Get
            Set(ByVal value As String)
                If dirPath = value Then Return
                Dim dirs As String() = Directory.GetDirectories(value)
                Items.Clear()
                For Each d As String In dirs
                    Items.Add(IO.Path.GetFileName(d))
                Next
                dirPath = value
                RaiseEvent Change(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

End Namespace
