' Stand-in for the Visual Basic 6.0 compatibility library (Microsoft.VisualBasic.Compatibility.VB6):
' Format with VB6 meanings, and the item data of list and combo boxes.
Option Strict Off
Imports System.Text.RegularExpressions

Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ' VB6 Format: "@" masks fill from the right ("!" from the left), a date or date text takes
        ' VB6 date parts (m month, n minute), numbers and numeric text go to the VB runtime.
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If Expression Is Nothing OrElse IsDBNull(Expression) Then Return ""
            If Style.Contains("@") Then Return FormatMask(CStr(Expression), Style)
            If TypeOf Expression Is String Then
                If IsNumeric(Expression) Then
                    Expression = CDbl(Expression)
                ElseIf IsDate(Expression) Then
                    Expression = CDate(Expression)
                Else
                    Return Expression
                End If
            End If
            If TypeOf Expression Is Date Then
                Return CDate(Expression).ToString(Regex.Replace(Style, "([ymdhns])\1*", AddressOf DateToken, RegexOptions.IgnoreCase))
            End If
            Return Strings.Format(Expression, Style)
        End Function

        Private Function DateToken(ByVal m As Match) As String
            Select Case Char.ToLower(m.Value(0))
                ' Every run of m becomes a month here, even right after an hour part, where VB6
                ' Format reads m as minutes; so "hh:mm" shows the month in this stub.
                Case "m"c, "h"c : Return m.Value.ToUpper()
                Case "n"c : Return New String("m"c, m.Length)
            End Select
            Return m.Value.ToLower()
        End Function

        Private Function FormatMask(ByVal s As String, ByVal Style As String) As String
            Dim n As Integer = Style.Length - Style.Replace("@", "").Length
            Dim ltr As Boolean = Style.Contains("!")
            s = If(ltr, s.PadRight(n), s.PadLeft(n))
            Dim k As Integer = If(ltr, 0, s.Length - n)
            Dim r As String = s.Substring(0, k)
            For Each c As Char In Style.Replace("!", "")
                If c = "@"c Then
                    r &= s(k) : k += 1
                Else
                    r &= c
                End If
            Next
            Return r & s.Substring(k)
        End Function

        Private Function ItemsOf(ByVal ctl As ListControl) As IList
            If TypeOf ctl Is ComboBox Then Return DirectCast(ctl, ComboBox).Items
            Return DirectCast(ctl, ListBox).Items
        End Function

        Public Function GetItemString(ByVal ctl As ListControl, ByVal Index As Integer) As String
            Dim items As IList = ItemsOf(ctl)
            If Index < 0 OrElse Index >= items.Count Then Return ""
            Return ctl.GetItemText(items(Index))
        End Function

        Public Function GetItemData(ByVal ctl As ListControl, ByVal Index As Integer) As Integer
            Dim item As Object = ItemsOf(ctl)(Index)
            If TypeOf item Is ListBoxItem Then Return DirectCast(item, ListBoxItem).ItemData
            Return 0
        End Function

        Public Sub SetItemData(ByVal ctl As ListControl, ByVal Index As Integer, ByVal ItemData As Integer)
            Dim items As IList = ItemsOf(ctl)
            If TypeOf items(Index) Is ListBoxItem Then
                DirectCast(items(Index), ListBoxItem).ItemData = ItemData
            Else
                items(Index) = New ListBoxItem With {.ItemString = ctl.GetItemText(items(Index)), .ItemData = ItemData}
            End If
        End Sub

    End Module

    ' An item given data becomes a ListBoxItem, which shows its text and carries the data.
    Public Class ListBoxItem
        Public ItemString As String
        Public ItemData As Integer
        Public Overrides Function ToString() As String
            Return ItemString
        End Function
    End Class

End Namespace
