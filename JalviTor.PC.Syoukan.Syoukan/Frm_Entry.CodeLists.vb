' Links two code boxes, city and treatment, to lookup lists and name labels. Typing a prefix
' reloads the list from a database table through lofncSetCombo. A single match, or a clicked row,
' fills in the code and the name, and leaving the box keeps the code only when a name was found.
' The shared flag loClick tells a list pick apart from typing, so TextChanged does not wipe the
' picked name. Leaving the city box with the required fields filled locks them, then calls
' lofncEnableChange and runs lofncSearchData. loKeyLock then makes the city box's Enter and Leave
' do nothing.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6
Partial Friend Class Frm_Entry
	Inherits System.Windows.Forms.Form
	
	Private Sub Lst_City_SelectedIndexChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Lst_City.SelectedIndexChanged
		If Lst_City.SelectedIndex < 0 Then Exit Sub
		' Tells the TextChanged raised below that the name came from the list, so it must not blank
		' it or replace it with item 0. Cleared again at the end of the pick.
		loClick = True
		
		' List rows are "code:name", split at the first colon, so "13:Tokyo" gives the label
		' "Tokyo" and the box "13". A row with no colon makes the length below -1, which VB.Left
		' rejects.
		Lbl_CityName.Text = Mid(VB6.GetItemString(Lst_City, Lst_City.SelectedIndex), InStr(VB6.GetItemString(Lst_City, Lst_City.SelectedIndex), ":") + 1)
		Txt_City.Text = VB.Left(VB6.GetItemString(Lst_City, Lst_City.SelectedIndex), InStr(VB6.GetItemString(Lst_City, Lst_City.SelectedIndex), ":") - 1)
		
		Txt_Recipient.Focus()
		Lst_City.Visible = False
		loClick = False
		
	End Sub
	
	Private Sub Txt_City_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_City.TextChanged
		Dim WkStr As String
		If loClick = False Then
			' Typing makes the earlier name invalid until a match is found again.
			Lbl_CityName.Text = ""
		End If
		'リスト項目を消去する
		WkStr = Txt_City.Text
		' Clearing the selection before removing rows raises SelectedIndexChanged with -1, which
		' that handler ignores.
		Lst_City.SelectedIndex = -1
		Do While Lst_City.Items.Count <> 0
			Lst_City.Items.RemoveAt(0)
		Loop 
		'DBの内容をコンボボックスに書き込む
		If lofncSetCombo("SELECT * FROM T_市町村 Where (T_市町村.code) Like '" & Replace(WkStr, "'", "''") & "*'", Lst_City) = False Then
			' A failed fill still jumps to the recipient at two characters, but the single-match
			' fill below is skipped.
			If Len(Txt_City.Text) = 2 Then Txt_Recipient.Focus()
			Exit Sub
		End If
		' Writing the code back re-enters this handler only if the text changes. The reload then
		' finds the same single row, the text is already equal, and it stops.
		If loClick = False And Lst_City.Items.Count = 1 Then
			Lbl_CityName.Text = Mid(VB6.GetItemString(Lst_City, 0), InStr(VB6.GetItemString(Lst_City, 0), ":") + 1)
			Txt_City.Text = VB.Left(VB6.GetItemString(Lst_City, 0), InStr(VB6.GetItemString(Lst_City, 0), ":") - 1)
		End If
		' Codes are two characters long, so focus moves on as soon as two are typed.
		If Len(Txt_City.Text) = 2 Then Txt_Recipient.Focus()
		
	End Sub
	
	Private Sub Txt_City_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_City.Enter
		' While the fields are locked, the list is not shown and selection is left alone.
		If loKeyLock = True Then Exit Sub
		Txt_City.SelectionStart = 0
		Txt_City.SelectionLength = Len(Txt_City.Text)
		Lst_City.Visible = True
	End Sub
	
	Private Sub Txt_City_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_City.Leave
		If loKeyLock = True Then Exit Sub
		If Txt_City.Text <> "" Then
			' Without a click, the name is taken only from a first row that is the typed code.
			If loClick = False And Lst_City.Items.Count > 0 AndAlso VB6.GetItemString(Lst_City, 0).StartsWith(Txt_City.Text & ":") Then
				Lbl_CityName.Text = Mid(VB6.GetItemString(Lst_City, 0), InStr(VB6.GetItemString(Lst_City, 0), ":") + 1)
			Else
				' After a click the name is already set, so only the flag is reset.
				loClick = False
			End If
			' A blank required field, or loDay being set, skips the search. The code then falls
			' through to the blank-name check.
			If Trim(Txt_Recipient.Text) = "" Or Trim(Cbo_Diagonosis.Text) = "" Or Trim(Txt_Diagonosis_Y.Text) = "" Or Trim(Txt_Diagonosis_M.Text) = "" Or loDay = True Then
			Else
				' The steps run in order: lock the fields, call lofncEnableChange with the Window
				' colour, then search. A False at any step exits before the final check.
				If lofncKeyLock(True, CStr(&H8000000F)) = True Then
					If lofncEnableChange(True, CStr(&H80000005)) = True Then
						If lofncSearchData = False Then
							Exit Sub
						End If
					Else
						Exit Sub
					End If
				Else
					Exit Sub
				End If
			End If
		Else
			' An empty code skips the search and calls lofncEnableChange with False and the
			' Control colour instead.
			If lofncEnableChange(False, CStr(&H8000000F)) = True Then
			Else
				Exit Sub
			End If
		End If
		' With no resolved name, the typed code is discarded.
		If Lbl_CityName.Text = "" Then
			Txt_City.Text = ""
		End If
		
	End Sub
	
	''' <summary>
	''' Works like the city handler but reads T_診療科. When the fill fails, the two-character jump to
	''' Txt_PublicPay1 still runs.
	''' </summary>
	Private Sub Txt_Treatment_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.TextChanged
		Dim WkStr As String
		If loClick = False Then
			Lbl_TreatmentName.Text = ""
		End If
		'リスト項目を消去する
		WkStr = Txt_Treatment.Text
		Lst_Treatment.SelectedIndex = -1
		Do While Lst_Treatment.Items.Count <> 0
			Lst_Treatment.Items.RemoveAt(0)
		Loop 
		'DBの内容をリストボックスに書き込む
		If lofncSetCombo("SELECT * FROM T_診療科 Where (T_診療科.code) Like '" & Replace(WkStr, "'", "''") & "*'", Lst_Treatment) = False Then
		Else
			If loClick = False And Lst_Treatment.Items.Count = 1 Then
				Lbl_TreatmentName.Text = Mid(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") + 1)
				Txt_Treatment.Text = VB.Left(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") - 1)
			End If
		End If
		If Len(Txt_Treatment.Text) = 2 Then Txt_PublicPay1.Focus()
		
	End Sub
	
	Private Sub Txt_Treatment_Enter(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.Enter
		Txt_Treatment.SelectionStart = 0
		Txt_Treatment.SelectionLength = Len(Txt_Treatment.Text)
		Lst_Treatment.Visible = True
	End Sub
	
	''' <summary>
	''' Only digits and Backspace pass. Enter and any other key become Chr(0) and are marked
	''' Handled, so typing "a" inserts nothing.
	''' </summary>
	Private Sub Txt_Treatment_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles Txt_Treatment.KeyPress
		Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
		Select Case KeyAscii
			Case System.Windows.Forms.Keys.Back, System.Windows.Forms.Keys.Return
				If KeyAscii = System.Windows.Forms.Keys.Return Then KeyAscii = 0
			Case Else
				If Not Chr(KeyAscii) Like "[0-9]" Then KeyAscii = 0
		End Select
		eventArgs.KeyChar = Chr(KeyAscii)
		If KeyAscii = 0 Then
			eventArgs.Handled = True
		End If
	End Sub
	
	Private Sub Txt_Treatment_Leave(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles Txt_Treatment.Leave
		If Txt_Treatment.Text <> "" Then
			If Not loClick And Lst_Treatment.Items.Count > 0 AndAlso VB6.GetItemString(Lst_Treatment, 0).StartsWith(Txt_Treatment.Text & ":") Then
				Lbl_TreatmentName.Text = Mid(VB6.GetItemString(Lst_Treatment, 0), InStr(VB6.GetItemString(Lst_Treatment, 0), ":") + 1)
			Else
				loClick = False
			End If
		End If
		
		' These two lines keep the code and the name either both set or both empty.
		If Lbl_TreatmentName.Text = "" Then Txt_Treatment.Text = ""
		If Txt_Treatment.Text = "" Then Lbl_TreatmentName.Text = "" : Exit Sub
		
	End Sub
	
	''' <summary>
	''' wkColor is ByRef and is rewritten: &amp;H80000005 becomes the Win32 Window colour and any
	''' other value the Control colour, and FromOle then reads that back. wkFlg True makes the
	''' fields read-only. The function returns True whenever it completes.
	''' </summary>
	Private Function lofncKeyLock(ByRef wkFlg As Boolean, ByRef wkColor As String) As Boolean
		Dim Ret As Boolean
		Ret = False
		' Mono's FromOle knows no system colours (&H800000nn): the two passed here become RGB.
		wkColor = System.Drawing.ColorTranslator.ToWin32(If(wkColor = &H80000005, System.Drawing.SystemColors.Window, System.Drawing.SystemColors.Control))
		'KeyLock
		'  wkFlg True:KeyLock ON  False:KeyLock OFF
		Txt_City.ReadOnly = wkFlg
		Txt_Recipient.ReadOnly = wkFlg
		' The combo has no ReadOnly, so it is disabled instead.
		If wkFlg = True Then
			Cbo_Diagonosis.Enabled = False
		Else
			Cbo_Diagonosis.Enabled = True
		End If
		Txt_Diagonosis_Y.ReadOnly = wkFlg
		Txt_Diagonosis_M.ReadOnly = wkFlg
		Txt_City.ReadOnly = wkFlg
		Txt_Recipient.ReadOnly = wkFlg
		Txt_Diagonosis_Y.ReadOnly = wkFlg
		Txt_Diagonosis_M.ReadOnly = wkFlg
		
		Txt_City.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Recipient.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Cbo_Diagonosis.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Diagonosis_Y.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Diagonosis_M.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		
		Txt_City.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Recipient.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Diagonosis_Y.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		Txt_Diagonosis_M.BackColor = System.Drawing.ColorTranslator.FromOle(CInt(wkColor))
		' Set last; it records the lock state that Txt_City's Enter and Leave check.
		loKeyLock = wkFlg
		
		lofncKeyLock = True
		
	End Function
	
	Private Sub SubGamen()
		
		' The sub-entry form is shown modally and disposed on leaving the Using block. This form
		' is shown again afterwards.
		Using wkSubForm As New Frm_SubEntry()
			wkSubForm.ShowDialog()
		End Using
		
		Me.Show()
		
	End Sub
	
	Private Sub WkDataAriChk()
		Dim WkData As DAO.Recordset
		WkData = gbSess.OpenRecordset("SELECT *  FROM WK_データ", DAO.RecordsetTypeEnum.dbOpenDynaset)
		' EOF right after opening means WK_データ has no rows, so the label is shown only when at
		' least one row exists.
		If WkData.EOF = True Then
			Lbl_DataAri.Visible = False
		Else
			Lbl_DataAri.Visible = True
		End If
		
		Call WkData.Close()
		WkData = Nothing
		
	End Sub
	
	''' <summary>
	''' Has no Handles clause; its EventHandler signature lets it be attached with AddHandler to
	''' hide the city list.
	''' </summary>
	Private Sub SetVisibleFalse_LstCity(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		
		Lst_City.Visible = False
		
	End Sub
	
	''' <summary>
	''' Same as the city version, for the treatment list.
	''' </summary>
	Private Sub SetVisibleFalse_LstTreatment(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
		
		Lst_Treatment.Visible = False
		
	End Sub
	
End Class
