Option Explicit On
Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module Matrix
#Region "declaration"

    ' *** API-Aufrufe von MatrixAPI.dll *************
    Public Declare Function rInit_MatrixAPI Lib "mxnet1_api.dll" () As Short
    Public Declare Function rRelease_MatrixAPI Lib "mxnet1_api.dll" () As Short
    Public Declare Function rGetVersionAPI Lib "mxnet1_api.dll" () As Integer
    Public Declare Function rGetVersionDRV_USB Lib "mxnet1_api.dll" () As Integer

    ' *** API-Aufrufe von Match_DL.dll *************
    Public Declare Function rDongle_Count Lib "mxnet1_api.dll" (ByVal DNG_Port As Short) As Short       ' Anzahl der angeschlossenen Dongles feststellen
    Public Declare Function rDongle_Version Lib "mxnet1_api.dll" (ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Integer  ' Version des ausgewählten Dongles feststellen
    Public Declare Function rDongle_Model Lib "mxnet1_api.dll" (ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short
    Public Declare Function rDongle_MemSize Lib "mxnet1_api.dll" (ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short  ' Größe des Anwenderdaten-Bereichs des ausgewählten Dongles feststellen
    ''' <summary>
    ''' DataIn is passed as its first element with a count. The call reads MaxVar Integers starting
    ''' at DataIn(0), so the array must hold at least MaxVar elements.
    ''' </summary>
    Public Declare Function rDongle_ReadData Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataIn As Integer, ByVal MaxVar As Short, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short ' Daten aus dem Dongle lesen
    Public Declare Function rDongle_ReadDataEx Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataIn As Integer, ByVal Fpos As Short, ByVal MaxVar As Short, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short ' Exct:Daten aus dem Dongle lesen
    ''' <summary>
    ''' DataOut is passed the same way: MaxVar Integers are taken from DataOut(0) onward.
    ''' </summary>
    Public Declare Function rDongle_WriteData Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataOut As Integer, ByVal MaxVar As Short, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short ' Daten in den Dongle schreiben
    Public Declare Function rDongle_WriteDataEx Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataOut As Integer, ByVal Fpos As Short, ByVal MaxVar As Short, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short ' Exct: Daten in den Dongle schreiben
    ''' <summary>
    ''' KeyData is passed as its first element. Write_Encryption_key fills KeyData(0) to KeyData(3)
    ''' before this call.
    ''' </summary>
    Public Declare Function rDongle_WriteKey Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef KeyData As Integer, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short ' Verschlüsselungs-Key in den Dongle schreiben
    Public Declare Function rDongle_ReadSerNr Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Integer ' Seriennummer des Dongles feststellen
    ''' <summary>
    ''' DataBlock is passed as its first element. Encrypt and decrypt overwrite it in place; this
    ''' sample fills and shows DataBlock(0) and DataBlock(1).
    ''' </summary>
    Public Declare Function rDongle_EncryptData Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataBlock As Integer, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short   ' Daten Encrypten
    Public Declare Function rDongle_DecryptData Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByRef DataBlock As Integer, ByVal DNG_Nummer As Short, ByVal DNG_Port As Short) As Short   ' Daten Decrypten

    ' *** API-Aufrufe von Match_Net.dll *************
    Public Declare Function rSetConfig_MatrixNet Lib "mxnet1_api.dll" (ByVal nAccess As Short, ByVal nFile As String) As Short
    Public Declare Function rLogIn_MatrixNet Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByVal AppSlot As Short, ByVal DNG_Nr As Short) As Short
    Public Declare Function rLogOut_MatrixNet Lib "mxnet1_api.dll" (ByVal UserCode As Integer, ByVal AppSlot As Short, ByVal DNG_Nr As Short) As Short

    ' *** Global variables ***
    Private RetCode As Short
    Private DNG_LPTADR As Short  ' Parallel-Port an dem Dongles angeschlossen sind
    Private DNG_Count As Short   ' Anzahl der angeschlossenen Dongles
    Private DNG_Nummer As Short  ' Fortlaufende Dongle-Nummer
    Private DNG_Mem As Short
    Private DNG_MaxVar As Short ' Anzahl variablen vom Typ Integer
    Private DNG_Version As Integer
    Private DNG_SerNr As Integer

    Private VerMajor As Short   ' Version
    Private VerMinor As Short

    Private AppSlot As Short    ' Network Application Slot

    ''' <summary>
    ''' Integer division by 65536 keeps the high word. For example, &amp;H00020005 = 131077, so
    ''' 131077 \ 65536 = 2 (major) and 131077 And &amp;HFFFF = 5 (minor).
    ''' </summary>
    Const Shift16 As Integer = &H10000     '=65536
    ''' <summary>
    ''' VB bounds are inclusive, so DataIn(256) has 257 elements (0..256), more than the 3 the
    ''' sample reads.
    ''' </summary>
    Dim DataIn(256) As Integer
    Dim DataOut(256) As Integer
    ''' <summary>
    ''' KeyData has 5 elements (0..4), and only 0..3 are filled.
    ''' </summary>
    Dim KeyData(4) As Integer
    Dim DataBlock(2) As Integer

    Const UserCode As Short = 1234  ' Sollte unbedingt von einer Seriennummer des Dongles abhängen
    Friend Const DNG_Port As Short = 85 ' Default-Port (dez)

#End Region

    '********** Select dongle from the dongle-listbox **********
    Public Sub SetActiveDongle(ByVal DngNr As Integer)
        ' CShort throws OverflowException if DngNr is outside the Short range. Until this is
        ' called, DNG_Nummer is 0.
        DNG_Nummer = CShort(DngNr)
    End Sub
    '********** How many are there **********
    'The function returns the number of dongles found. If the return code is 0 no (matrix) dongle was found.
    Public Sub Number_of_Dongles()
        ' Every sub calls rInit_MatrixAPI first and rRelease_MatrixAPI last. Every early exit
        ' after a successful init releases first, so keep that pairing when adding exits. The
        ' return code of the release is never checked.
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' A zero or negative count is reported as "no dongle found". The two cases are not told
        ' apart.
        DNG_Count = rDongle_Count(DNG_Port)

        If DNG_Count <= 0 Then     'ERROR!
            MsgBox("ドングルが見つかりません")
        Else
            MsgBox("ドングル数: " & DNG_Count)
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub

    '********** Memory size of the connected dongle **********
    'The function returns the size of the user memory in bytes.
    Public Sub Memory_of_Dongle()
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        DNG_Mem = rDongle_MemSize(DNG_Nummer, DNG_Port)

        If DNG_Mem <= 0 Then     'ERROR!
            MsgBox("メモリサイズ確認中にエラー")
        Else
            ' "/" is floating division and CShort rounds half to even. For example, 20 bytes gives
            ' 5 variables, and 10 bytes gives 2.5, which becomes 2. The message shows the variable
            ' count, not bytes.
            DNG_MaxVar = CShort(DNG_Mem / 4)    ' 4 is variable size of "integer"
            MsgBox("メモリサイズ: " & DNG_MaxVar)
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub

    '********** Version number **********
    'The major version number is found in the high word, the minor version in the low word.
    'Each number is additionally shown in hexadecimal. Please download the latest official version from the website to get the latest version.
    Public Sub Version_of_Dongle()
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        DNG_Version = rDongle_Version(DNG_Nummer, DNG_Port)

        ' Zero and negative results are both treated as errors, so only positive values reach the
        ' word split below.
        If DNG_Version <= 0 Then     'ERROR!
            MsgBox("バージョン取得中にエラー")
        Else
            ' Low word is the minor version, high word the major version (see Shift16).
            VerMinor = CShort(DNG_Version And &HFFFF)
            VerMajor = CShort(DNG_Version \ Shift16)
            MsgBox("バージョン: " & CStr(VerMajor) & "." & CStr(VerMinor))
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub

    '********** Read serial number of the dongle **********
    'The function returns the serial number of the dongle in the dongle list. If all dongles in the list are to be checked,
    'the function has to called repeatedly, once for each dongle via its number. Even though the serial number is divided into two words,
    'it is returned as double word (long integer).
    Public Sub Read_Dongle_SerNr()
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' Serial Number of DNG_Nummer in Dongle-List (1..n) 

        DNG_SerNr = rDongle_ReadSerNr(UserCode, DNG_Nummer, DNG_Port)

        ' Only a negative result is an error here, so a serial number of 0 is shown as valid.
        If DNG_SerNr < 0 Then
            MsgBox("エラー: " & DNG_SerNr)
            RetCode = rRelease_MatrixAPI()
            Exit Sub
        Else
            MsgBox("シリアル番号:  (dec) " & DNG_SerNr & "    (hex) " & Hex(DNG_SerNr))
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub

    '********** Read data from the dongle **********
    'The function returns 0 on success. Other return values indicate an error.
    'The data field of the dongle is filled with zero, if the dongle is new and was never programmed.
    'Note: the program is stopped at the parallel port as soon as there is no dongle present with the desired serial number.
    Public Sub Read_Dongle_Data()
        Dim J As Integer
        Dim RetText As String

        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' The count 3 must match the display loop below (0 To 2). A smaller count would show stale
        ' DataIn values.
        RetCode = rDongle_ReadData(UserCode, DataIn(0), 3, DNG_Nummer, DNG_Port)

        ' Only a negative RetCode is treated as failure; zero and positive values are shown as
        ' success.
        If RetCode < 0 Then
            MsgBox("エラー: " & RetCode)
            RetCode = rRelease_MatrixAPI()
            Exit Sub
        Else
            RetText = "フィールドデータ: " & vbCr & vbCr
            For J = 0 To 2
                RetText = RetText & "Var" & VB6.Format(J + 1, "0000") _
                    & ":  " & CStr(DataIn(J)) & vbCr
            Next

            MsgBox(RetText)
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub


    '********** Write data into dongle **********
    'Normally the user code should be dependent on the serial number (serial  number code protection). 
    'This ensures that the user code cannot be determined by disassembling the program. The function returns 0 on success.
    'Other return values indicate an error. The program is stopped as soon as there is no dongle present with the desired serial number.
    Public Sub Write_Dongle_Data()

        Dim J As Integer

        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' Write Data
        For J = 0 To 2
            ' Fills DataOut(0..2) with 101, 102 and 103. The message below names these values
            ' literally, so update it if the loop changes.
            DataOut(J) = 101 + J
        Next

        ' The count 3 must match the three elements filled above.
        RetCode = rDongle_WriteData(UserCode, DataOut(0), 3, DNG_Nummer, DNG_Port)

        If RetCode < 0 Then
            MsgBox("エラー: " & RetCode)
        Else
            MsgBox("フィールド1-3に 101,102,103を書き込みました")
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub


    '********** Write (new) keys into the dongle **********
    'The encryption/decryption key consists of two double words.
    'For a remark concerning the user code, read the remark in the help topic the write data into the dongle.
    'This function returns 0 on success, other return values indicate an error.
    'The program is stopped as soon as there is no dongle present with the desired serial number.
    Public Sub Write_Encryption_key(ByVal enckeys() As Integer)
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If
        ' Write new Key
        Dim J As Integer
        For J = 0 To 3
            ' enckeys must have at least 4 elements, or this throws IndexOutOfRangeException.
            ' Extra elements are ignored.
            KeyData(J) = enckeys(J)
        Next
        RetCode = rDongle_WriteKey(UserCode, KeyData(0), DNG_Nummer, DNG_Port)

        If RetCode < 0 Then
            MsgBox("エラー: " & RetCode)

        Else
            MsgBox("暗号鍵を書き込みました")
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub


    '********** Encrypt and decrypt data **********
    'The encryption/decryption key in the memory of the dongle and the intermediate shuffler table are used for data encryption/decryption,
    'therefore each dongle present encrypts/decrypts differently. Data can only be decrypted by the dongle that was used for encryption. How the data itself
    'is encrypted/decrypted is kept secret by matrix. The algorithm (the "crypto algorithm") is kept secret. You do not have to program encryption routines
    'yourself any more; all you have to do is call the api functions for encryption/decryption.
    'rDongle_EncryptData and rDongle_DecryptData return 0 on success. Other return values indicate an error.
    'For a remark concerning the user code, read the remark in the help topic the write data into the dongle.
    'The program is stopped as soon as there is no dongle present with the desired serial number.
    Public Sub Dongle_Encrypt_Decrypt()

        Dim TmpStr As String

        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' Through dividing by 2 in the encryption sequence, only even numbers occur in the encrypted output.
        ' This means that the last bit of each long variable will always be 0 for the encrypted code.
        DataBlock(0) = 1234567890 ' must Long, even
        ' Both words are overwritten by the encrypt call, so the plaintext is captured in TmpStr
        ' before it.
        DataBlock(1) = 1234567890 ' must Long, even

        ' show plain text
        TmpStr = "プレーンデータ:   " & vbTab _
                 & "(dec)  " & CStr(DataBlock(0)) & vbTab _
                 & "   " & CStr(DataBlock(1)) & vbCr _
                 & vbTab & vbTab & "(hex)  " _
                 & Hex(DataBlock(0)) & vbTab _
                 & "   " & Hex(DataBlock(1)) & vbCr & vbCr

        ' ENCRYPT Data
        RetCode = rDongle_EncryptData(UserCode, DataBlock(0), DNG_Nummer, DNG_Port)

        If RetCode < 0 Then
            MsgBox("エラー: " & RetCode)
            RetCode = rRelease_MatrixAPI()
            Exit Sub
        End If

        ' show cryp text
        TmpStr = TmpStr & "暗号化後データ: " & vbTab _
            & "(dec)  " & CStr(DataBlock(0)) & vbTab _
            & "   " & CStr(DataBlock(1)) & vbCr _
            & vbTab & vbTab & "(hex)  " _
            & Hex(DataBlock(0)) & vbTab _
            & "   " & Hex(DataBlock(1)) & vbCr & vbCr

        ' DECRYPT Data (BACK)
        RetCode = rDongle_DecryptData(UserCode, DataBlock(0), DNG_Nummer, DNG_Port)

        If RetCode < 0 Then
            MsgBox("Error " & RetCode)
            RetCode = rRelease_MatrixAPI()
            Exit Sub
        End If

        ' show decryp back text
        MsgBox(TmpStr & "復号化後データ: " & vbTab _
            & "(dec)  " & CStr(DataBlock(0)) & vbTab _
            & "   " & CStr(DataBlock(1)) & vbCr _
            & vbTab & vbTab & "(hex)  " _
            & Hex(DataBlock(0)) & vbTab _
            & "   " & Hex(DataBlock(1)) & vbCr & vbCr)

        RetCode = rRelease_MatrixAPI()
    End Sub

    '********** Version number of the API and device driver **********
    'The function rGetVersionAPI returns the version number of the API. The major version number is found in the high word, the minor version in the low word.
    'Each number is additionally shown in hexadecimal. Please download the latest official version from the website to get the latest version.
    Public Sub Version_of_API()
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        Dim TmpRet As Integer
        TmpRet = rGetVersionAPI()
        ' Only 0 is treated as an error here, unlike the dongle version, where negatives are
        ' errors too.
        If TmpRet = 0 Then
            MsgBox("エラー: " & TmpRet)
        Else
            ' API Version
            VerMinor = CShort(TmpRet And &HFFFF)
            VerMajor = CShort(TmpRet \ Shift16)
            MsgBox("Matrix-APIバージョン: " & CStr(VerMajor) & "." & CStr(VerMinor))
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub
    '********** log in and log out on a network dongle **********
    'This sample program for log in and log out assumes you are not using a *.ini file for predefinig the network license parameters. If you define the appslot and IP from a config file, you can only access them by using a *.ini file. Read the matrixapi.h manual for more information.
    Public Sub Dongle_Network()
        RetCode = rInit_MatrixAPI()

        If RetCode < 0 Then     'ERROR!
            MsgBox("初期化エラー")
            Exit Sub
        End If

        ' Slot 2 is fixed for this sample and is used by both login and logout.
        AppSlot = 2              ' App Slot defined for the network application. Note: only 1-16 is allowed, AppSlot 1 is the default. 
        ' The network calls take the dongle number but no port.
        RetCode = rLogIn_MatrixNet(UserCode, AppSlot, DNG_Nummer)
        If RetCode < 0 Then     ' Login failed, decribe reason    
            ' The message for -31 says no free appSlot is left (license limit). Other negatives
            ' show the raw code.
            If (RetCode = -31) Then
                MsgBox("ライセンス上限!" & vbCr & "appSlotに空きはありません")
            Else
                MsgBox("ログインエラー " & RetCode)
            End If
        Else
            ' A non-negative return is shown as the number of free slots.
            MsgBox("ログイン成功!  空きスロット数: " _
                        & RetCode & vbCr _
                        & vbCr)
        End If

        ' Logout always runs, even when login failed, and its result is reported separately.
        RetCode = rLogOut_MatrixNet(UserCode, AppSlot, DNG_Nummer)
        If RetCode < 0 Then     ' Logout failed, decribe reason    
            MsgBox("ログアウト失敗!  " & RetCode)
        Else
            MsgBox("ログアウト成功 ! 空きスロット数: " & RetCode)
        End If

        RetCode = rRelease_MatrixAPI()
    End Sub
End Module
