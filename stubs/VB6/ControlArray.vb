' Stand-in for the control arrays of the Visual Basic 6.0 compatibility library
' (Microsoft.VisualBasic.Compatibility.VB6 LabelArray and TextBoxArray).
Option Strict Off
Imports System.ComponentModel

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Class ControlArray(Of T As Control)
        Inherits Component
        Implements ISupportInitialize

        Private ReadOnly items As New Dictionary(Of Short, T)

        Public Sub New(ByVal Container As IContainer)
            Container.Add(Me)
        End Sub

        Public Overridable Sub SetIndex(ByVal o As T, ByVal Index As Short)
            items(Index) = o
        End Sub

        Public Function GetIndex(ByVal o As T) As Short
            For Each p As KeyValuePair(Of Short, T) In items
                If p.Value Is o Then Return p.Key
            Next
            Return -1
        End Function

        Default Public ReadOnly Property Item(ByVal Index As Short) As T
            Get
                Return items(Index)
            End Get
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class LabelArray
        Inherits ControlArray(Of Label)

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub
    End Class

    ' DoubleClick of any member is raised here with that TextBox as the sender.
    Public Class TextBoxArray
        Inherits ControlArray(Of TextBox)

        ''' <summary>
        ''' Only DoubleClick is declared and forwarded in this stub. The library's TextBoxArray also
        ''' raises its members' other events, such as Click and KeyPress.
        ''' </summary>
        Public Event DoubleClick As EventHandler

        Public Sub New(ByVal Container As IContainer)
            MyBase.New(Container)
        End Sub

        Public Overrides Sub SetIndex(ByVal o As TextBox, ByVal Index As Short)
            MyBase.SetIndex(o, Index)
            AddHandler o.DoubleClick, Sub(sender, e) RaiseEvent DoubleClick(sender, e)
        End Sub
    End Class

End Namespace
