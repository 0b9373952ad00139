Imports System.IO
Imports JalviTor.PC.Syoukan.Syoukan
Imports Xunit
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

''' <summary>The database upgrades Main runs, and master tables read into lists.</summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Opens a snapshot of every column through the shared session and returns how many fields it
    ''' has, so the test can see columns added without naming them. The recordset is closed before
    ''' the count is returned.
    ''' </summary>
    Private Shared Function FieldCount(table As String) As Integer
        Dim rs = gbSess.OpenRecordset("SELECT * FROM " & table, DAO.RecordsetTypeEnum.dbOpenSnapshot)
        FieldCount = rs.Fields.Count
        rs.Close()
    End Function

    <Fact>
    Public Sub OldLayoutIsUpgradedKeepingSettingsAndRecipients()
        ' Rebuilds T_基本 with only seven columns and marks T_設定 as version 1, so the upgrade has
        ' work to do. The row and the settings written here are checked afterwards to have
        ' survived it.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K01乳幼児,
            "DROP TABLE T_基本",
            "CREATE TABLE T_基本 (code TEXT, recipient TEXT, name TEXT, birthday DATETIME, n_insurance INTEGER, n_insurance_no TEXT, n_ratio INTEGER)",
            "INSERT INTO T_基本 VALUES ('6', '1234567', '鹿児島　花子', '2020-04-01 00:00:00', 1, '06460001', 2)",
            "UPDATE T_設定 SET no = '7654321', name = '旧医院', Ver = 1")
        Assert.Equal(7, FieldCount("T_基本"))

        Assert.True(lofncMdbUpdate())

        ' The upgrade adds two columns to T_基本 (7 to 9) and keeps the text and date values. It
        ' also raises Ver from 1 to 1.1.
        Assert.Equal(9, FieldCount("T_基本"))
        Assert.Equal("鹿児島　花子", Scalar("SELECT * FROM T_基本 WHERE recipient = '1234567'", "name"))
        Assert.Equal(#4/1/2020#, Scalar("SELECT * FROM T_基本", "birthday"))
        Assert.Equal("7654321", Scalar("SELECT * FROM T_設定", "no"))
        Assert.Equal(1.1, CDbl(Scalar("SELECT * FROM T_設定", "Ver")))
        ' The upgrade leaves Medic_ins_OLD.mdb in the program folder, and that copy still has the
        ' seven-column table.
        Dim old = DAODBEngine_definst.OpenDatabase(Path.Combine(ProgramFolder, "Medic_ins_OLD.mdb"))
        Dim rs = old.OpenRecordset("SELECT * FROM T_基本")
        Assert.Equal(7, rs.Fields.Count)
        rs.Close()
        old.Close()
    End Sub

    <Fact>
    Public Sub EncryptionUpgradeAddsTheFlagTable()
        ' Dropping T_暗号化 at version 1.1 leaves LofncMdbUpdate_Enc the job of recreating it. That
        ' step writes EncFlg as その他設定 and raises Ver to 4.0.
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障, "DROP TABLE T_暗号化", "UPDATE T_設定 SET Ver = 1.1")

        Assert.True(LofncMdbUpdate_Enc())

        Assert.Contains(gbSess.TableDefs().Cast(Of DAO.TableDef)(), Function(t) t.Name = "T_暗号化")
        Assert.Equal(Enum_EncryptionMode.その他設定, CInt(Scalar("SELECT * FROM T_暗号化", "EncFlg")))
        Assert.Equal(4.0, CDbl(Scalar("SELECT * FROM T_設定", "Ver")))
    End Sub

    <Fact>
    Public Sub SetComboShowsCodeAndNameAndKeepsTheCode()
        OpenFreshDatabase(JigyoInfo.Enum_JigyoKubun.K03重度心障)
        Dim combo As New ComboBox
        combo.Items.Add("stale")
        ' A ComboBox is cleared before filling, so the stale item is gone. Each item reads
        ' "code:name", and the code is kept as item data, so index 1 carries 5.
        Assert.True(lofncSetCombo("T_元号", combo))
        Assert.Equal({"4:平成", "5:令和"}, combo.Items.Cast(Of Object).Select(Function(i) combo.GetItemText(i)))
        Assert.Equal(5, VB6.GetItemData(combo, 1))

        ' A list is appended to, not cleared; the code filter is Jet's Like.
        Dim list As New ListBox
        list.Items.Add("6:伊佐市")
        ' The source may be a whole SELECT instead of a table name. Like '5*' matches codes that
        ' begin with 5, which gives 50, 51 and 52. The new rows follow the existing item, so index
        ' 3 holds 52.
        Assert.True(lofncSetCombo("SELECT * FROM T_市町村 Where (T_市町村.code) Like '5*'", list))
        Assert.Equal({"6:伊佐市", "50:屋久島町", "51:南九州市", "52:姶良市"}, list.Items.Cast(Of Object).Select(Function(i) list.GetItemText(i)))
        Assert.Equal(52, VB6.GetItemData(list, 3))
    End Sub
End Class
