''' <summary>
''' Builds a window for exercising attached dongles. On load it lists their numbers from 1, and
''' selecting one makes it the active dongle. Each of ten stacked buttons runs one job, and four
''' number fields at the bottom hold the integers the key-writing job sends.
''' </summary>
Public Class MainForm
    Inherits Form

    Friend WithEvents DongleList As New ListBox With {.Location = New Point(12, 12), .Size = New Size(120, 330)}
    Friend KeyFields(3) As NumericUpDown

    Public Sub New()
        Text = "ドングル"
        ClientSize = New Size(470, 390)
        Controls.Add(DongleList)
        AddJob("ドングル数", AddressOf Number_of_Dongles)
        AddJob("メモリサイズ", AddressOf Memory_of_Dongle)
        AddJob("ドングルバージョン", AddressOf Version_of_Dongle)
        AddJob("シリアル番号", AddressOf Read_Dongle_SerNr)
        AddJob("データ読み込み", AddressOf Read_Dongle_Data)
        AddJob("データ書き込み", AddressOf Write_Dongle_Data)
        ' The lambda reads the fields only when clicked, so it can refer to KeyFields before the
        ' loop below creates them; their Integer range keeps CInt from overflowing.
        AddJob("暗号鍵書き込み", Sub() Write_Encryption_key(KeyFields.Select(Function(k) CInt(k.Value)).ToArray()))
        AddJob("暗号化/復号化", AddressOf Dongle_Encrypt_Decrypt)
        AddJob("APIバージョン", AddressOf Version_of_API)
        AddJob("ネットワーク ログイン/ログアウト", AddressOf Dongle_Network)
        For i = 0 To 3
            KeyFields(i) = New NumericUpDown With {.Minimum = Integer.MinValue, .Maximum = Integer.MaxValue,
                                                   .Location = New Point(12 + 113 * i, 355), .Width = 105}
        Next
        Controls.AddRange(KeyFields)
    End Sub

    Private Sub AddJob(ByVal label As String, ByVal job As Action)
        ' Buttons are stacked by control count: with only DongleList added, the first gets y = 12,
        ' the second 45 and the tenth 309, so jobs must be added before the key fields.
        Dim button As New Button With {.Text = label, .Location = New Point(150, 33 * Controls.Count - 21), .Size = New Size(300, 28)}
        AddHandler button.Click, Sub() job()
        Controls.Add(button)
    End Sub

    '********** Dongle-List (1..n) **********
    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        rInit_MatrixAPI()
        For nr = 1 To rDongle_Count(DNG_Port)
            DongleList.Items.Add(nr)
        Next
        rRelease_MatrixAPI()
    End Sub

    Private Sub DongleList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DongleList.SelectedIndexChanged
        ' Passes the 1-based dongle number, or 0 when SelectedIndex is -1 because nothing is
        ' selected.
        SetActiveDongle(DongleList.SelectedIndex + 1)
    End Sub
End Class
