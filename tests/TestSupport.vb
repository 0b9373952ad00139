Imports System.IO
Imports System.Reflection
Imports JalviTor.PC.Syoukan.Syoukan

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh database beside the program, opened as Main opens it, and a
''' person at the screen who answers the message boxes.
''' </summary>
Public Module TestSupport

    ''' <summary>The program folder (My.Application.Info.DirectoryPath in the program).</summary>
    Public ReadOnly Property ProgramFolder As String
        Get
            Return JalviTor.PC.Syoukan.Syoukan.My.MyProject.Application.Info.DirectoryPath
        End Get
    End Property

    ''' <summary>
    ''' Copies the built template to Medic_ins.mdb, runs the scheme's Init (Init keeps the first
    ''' scheme of a process, so the tests forget it first) and connects as Main does, then runs
    ''' each SQL statement given.
    ''' </summary>
    Public Sub OpenFreshDatabase(kubun As JigyoInfo.Enum_JigyoKubun, ParamArray sql() As String)
        If gbSess IsNot Nothing Then lofncDisConnect()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Medic_ins_NEW.mdb"), Path.Combine(ProgramFolder, "Medic_ins.mdb"), True)
        GetType(JigyoInfo).GetField("_Instance", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        JigyoInfo.Init(kubun)
        lofncConnectDB()
        For Each s In sql
            gbSess.Execute(s)
        Next
    End Sub

    ''' <summary>Reads one field of the first row with the program's own connection.</summary>
    Public Function Scalar(sql As String, field As String) As Object
        Dim rs = gbSess.OpenRecordset(sql)
        Dim v As Object = If(rs.EOF, Nothing, rs.Fields(field).Value)
        rs.Close()
        Return v
    End Function

    ''' <summary>A click on a list item: the code box shows the list, the list takes focus, then the index.</summary>
    Public Sub Pick(box As TextBox, list As ListBox, index As Integer)
        box.Focus()
        list.Focus()
        list.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Runs an action while a timer answers each message box it shows with the next of the
    ''' given button texts ("OK", "Yes", "No", "Cancel"; OK once they run out), and returns the
    ''' texts of the boxes in order.
    ''' </summary>
    Public Function Answering(action As Action, ParamArray buttons() As String) As List(Of String)
        Dim seen As New List(Of String)
        Dim queue As New Queue(Of String)(buttons)
        Dim t As New Timer With {.Interval = 50}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name <> "MessageBoxForm" OrElse Not f.Visible Then Continue For
                                   seen.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                                   Dim answer = If(queue.Count > 0, queue.Dequeue(), "OK")
                                   For Each c As Control In f.Controls
                                       If TypeOf c Is Button AndAlso c.Text = answer Then CType(c, Button).PerformClick() : Exit For
                                   Next
                                   Exit For
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
        Return seen
    End Function

    ' Answering, and also each file or folder dialog with the next path: typed as the file name, or
    ' taken as the selected folder; its OK is clicked through BeginInvoke.
    Public Function WithDialogs(action As Action, ParamArray paths() As String) As List(Of String)
        Dim q As New Queue(Of String)(paths)
        Dim t As New Timer With {.Interval = 50}
        Dim nf = BindingFlags.NonPublic Or BindingFlags.Instance
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If f.GetType().Name <> "DialogForm" OrElse Not f.Visible OrElse q.Count = 0 Then Continue For
                                   Dim d = f.GetType().GetField("owner", nf).GetValue(f), ok As Button
                                   If TypeOf d Is FileDialog Then
                                       CType(GetType(FileDialog).GetField("fileNameComboBox", nf).GetValue(d), ComboBox).Text = q.Dequeue()
                                       ok = GetType(FileDialog).GetField("openSaveButton", nf).GetValue(d)
                                   Else
                                       CType(d, FolderBrowserDialog).SelectedPath = q.Dequeue()
                                       ok = GetType(FolderBrowserDialog).GetField("okButton", nf).GetValue(d)
                                   End If
                                   f.BeginInvoke(Sub() ok.PerformClick())
                                   Exit For
                               Next
                           End Sub
        t.Start()
        Try
            Return Answering(action)
        Finally
            t.Dispose()
        End Try
    End Function
End Module
