' Each test drives MainForm as a user does: select a dongle in the list, click job buttons, read the message boxes.
Public Class MainFormTests
    ' Shows the form, selects dongle (0: none), clicks the buttons in turn and returns the texts of the message boxes shown.
    Private Shared Function Click(ByVal form As MainForm, ByVal dongle As Integer, ParamArray labels() As String) As List(Of String)
        Dim shown As New List(Of String)
        Using form
            ' Polls every 50 ms on the UI thread, so it can record and close a message box while
            ' the click that opened it is still waiting.
            Using closer As New Timer With {.Interval = 50}
                AddHandler closer.Tick,
                    Sub()
                        For Each box In Application.OpenForms.Cast(Of Form)().ToList()
                            ' Only forms with a non-public instance field named msgbox_text count
                            ' as message boxes, so the main form is never closed here.
                            Dim text = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                            If text IsNot Nothing Then shown.Add(CStr(text.GetValue(box))) : box.Close()
                        Next
                    End Sub
                closer.Start()
                ' Dongle 0 maps to SelectedIndex -1, which selects nothing, so the active dongle
                ' is reset here rather than through the list.
                SetActiveDongle(0) ' the module holds 0 until a dongle is selected, as when the program starts
                form.Show()
                form.DongleList.SelectedIndex = dongle - 1
                For Each label In labels
                    ' Single fails the test when no button, or more than one, has the label.
                    form.Controls.OfType(Of Button)().Single(Function(b) b.Text = label).PerformClick()
                Next
            End Using
        End Using
        Return shown
    End Function

    Private Shared Function Click(ByVal dongle As Integer, ParamArray labels() As String) As List(Of String)
        Return Click(New MainForm(), dongle, labels)
    End Function

    <Fact>
    Public Sub CountShowsTheAttachedDongles()
        Dim form As New MainForm()
        ' One message per click; the list holds 1 and 2 because Show raised Load, which filled it
        ' from the count.
        Assert.Equal({"ドングル数: 2"}, Click(form, 1, "ドングル数"))
        Assert.Equal({1, 2}, form.DongleList.Items.Cast(Of Integer)())
    End Sub

    <Fact>
    Public Sub SelectingDongle2ShowsAnotherSerialNumber()
        Dim first = Click(1, "シリアル番号").Single()
        Dim second = Click(2, "シリアル番号").Single()
        Assert.StartsWith("シリアル番号:  (dec) ", first)
        Assert.StartsWith("シリアル番号:  (dec) ", second)
        ' Both start with the same heading, so only the numbers after it can make them differ.
        Assert.NotEqual(first, second)
    End Sub

    <Fact>
    Public Sub MemorySizeShowsTheVariableCount()
        Assert.Equal({"メモリサイズ: 64"}, Click(1, "メモリサイズ"))
    End Sub

    <Fact>
    Public Sub VersionShowsMajorDotMinor()
        Assert.Equal({"バージョン: 3.1"}, Click(1, "ドングルバージョン"))
    End Sub

    <Fact>
    Public Sub ReadDataShowsANewDonglesZeroedFields()
        ' Expects three fields, each line closed by vbCr, with an empty line after the heading.
        Assert.Equal({"フィールドデータ: " & vbCr & vbCr & "Var0001:  0" & vbCr & "Var0002:  0" & vbCr & "Var0003:  0" & vbCr},
                     Click(2, "データ読み込み"))
    End Sub

    <Fact>
    Public Sub WrittenDataReadsBack()
        ' Both clicks run on the same form: the write confirmation comes first, then the read
        ' shows the written values.
        Assert.Equal({"フィールド1-3に 101,102,103を書き込みました",
                      "フィールドデータ: " & vbCr & vbCr & "Var0001:  101" & vbCr & "Var0002:  102" & vbCr & "Var0003:  103" & vbCr},
                     Click(1, "データ書き込み", "データ読み込み"))
    End Sub

    <Fact>
    Public Sub EncryptThenDecryptGivesThePlainValuesBack()
        ' The box text splits on vbCr: element 0 is the plain value, 3 the encrypted one, and 6
        ' and 7 the decrypted pair checked against elements 0 and 1.
        Dim lines = Split(Click(1, "暗号化/復号化").Single(), vbCr)
        Assert.Equal("プレーンデータ:   " & vbTab & "(dec)  1234567890" & vbTab & "   1234567890", lines(0))
        Assert.DoesNotContain("1234567890", lines(3))
        Assert.Equal(lines(0).Replace("プレーンデータ:   ", "復号化後データ: "), lines(6))
        Assert.Equal(lines(1), lines(7))
    End Sub

    <Fact>
    Public Sub NewKeyChangesTheCipherTextAndStillDecrypts()
        Dim before = Split(Click(1, "暗号化/復号化").Single(), vbCr)
        Dim form As New MainForm()
        For i = 0 To 3
            ' Gives key values 7, -993, -1993 and -2993 for i = 0 to 3.
            form.KeyFields(i).Value = -1000 * i + 7
        Next
        ' Both clicks use the same form, so encryption runs under the new key; shown(0) is the key
        ' confirmation and shown(1) the encryption box.
        Dim shown = Click(form, 1, "暗号鍵書き込み", "暗号化/復号化")
        Dim after = Split(shown(1), vbCr)
        Assert.Equal("暗号鍵を書き込みました", shown(0))
        Assert.NotEqual(before(3), after(3))
        ' The cipher text changes, but decryption still returns the same plain line.
        Assert.Equal(before(6), after(6))
    End Sub

    <Fact>
    Public Sub ApiVersionShowsMajorDotMinor()
        Assert.Equal({"Matrix-APIバージョン: 1.0"}, Click(1, "APIバージョン"))
    End Sub

    <Fact>
    Public Sub NetworkLogInAndLogOutAreRefused()
        ' One button shows two boxes: the refused login, then the failed logout with -1.
        Assert.Equal({"ライセンス上限!" & vbCr & "appSlotに空きはありません", "ログアウト失敗!  -1"},
                     Click(1, "ネットワーク ログイン/ログアウト"))
    End Sub

    <Fact>
    Public Sub JobsWithNoDongleSelectedShowTheApiError()
        ' Seven clicks give seven boxes: memory size and version have their own error texts, and
        ' the other five show -1.
        Assert.Equal({"メモリサイズ確認中にエラー", "バージョン取得中にエラー", "エラー: -1", "エラー: -1", "エラー: -1", "エラー: -1", "エラー: -1"},
                     Click(0, "メモリサイズ", "ドングルバージョン", "シリアル番号", "データ読み込み", "データ書き込み", "暗号鍵書き込み", "暗号化/復号化"))
    End Sub

    <Fact>
    Public Sub CountWithNoDongleAttachedSaysNoneFound()
        ' Must be set before Click shows the form, because Load fills the list from the count.
        Environment.SetEnvironmentVariable("MX_STUB_DONGLES", "0")
        Try
            Dim form As New MainForm()
            Assert.Equal({"ドングルが見つかりません"}, Click(form, 0, "ドングル数"))
            Assert.Empty(form.DongleList.Items)
        Finally
            ' Cleared even when the test fails, so later tests see the usual dongles.
            Environment.SetEnvironmentVariable("MX_STUB_DONGLES", Nothing)
        End Try
    End Sub
End Class
