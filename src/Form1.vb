''' <summary>
''' Encrypts a fixed dummy file with a password and saves the result under a name read from a
''' settings file, all when the form loads, without showing the form. The load handler first reads
''' the password file, then the settings file, and runs the encryption only when both reads succeed.
''' The two reader methods fill shared fields and report through a ByRef code: 0 for success, 1 for
''' an empty value, 2 for a read error. CryptFile derives an RC4 key from the MD5 hash of the
''' password and transforms the whole file in one buffer.
''' </summary>
Public Class Form1

    Dim filename As String
    Dim outFileName As String
    Dim password As String
    Dim DMfile As String
    Dim DMini As String
    Dim KSDXpw As String

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim er As Integer
        '
        Me.Hide()
        ' All three files are looked up in the executable's own folder.
        DMfile = My.Application.Info.DirectoryPath & "\KSDXdmy.KSDX"
        DMini = My.Application.Info.DirectoryPath & "\KSDXdmy.INI"
        KSDXpw = My.Application.Info.DirectoryPath & "\KSDXpw.INI"

        ' bDecrypt is never assigned, so it keeps its default False and CryptFile encrypts.
        Dim bDecrypt As Boolean
        Dim r As Boolean
        er = 0 'no error
        ' The password is read first; if that fails, the settings file is not read and nothing is
        ' written.
        ksdxPASSGet(er)
        If er = 0 Then '正常
            Err.Clear()
            er = 0 'no error
            ksdxINIGet(er)
            If er = 0 Then '正常
                r = CryptFile(DMfile, outFileName, password, bDecrypt)
                If r = False Then
                    MessageBox.Show("暗号化できません", CStr(Err.Number) & ErrorToString(Err.Number))
                Else
                    MessageBox.Show(outFileName & " で　KSDXファイルを保存しました")
                End If
            End If
        End If
        ' The form closes after the single run, so the program ends with no window shown.
        Me.Close()

    End Sub

    Public Sub ksdxINIGet(ByRef er As Short)
        On Error Resume Next
        Dim FNo As Short
        Dim Buf As String
        '
        Buf = ""
        er = 0 'no error

        outFileName = ""
        ' The number is taken before the open, so a failing open still closes a valid handle
        ' number.
        FNo = FreeFile() ' 空いているファイル番号を取得

        On Error Resume Next
        FileOpen(FNo, DMini, OpenMode.Input)
        ' Input reads only the first field of the file, so text after a comma or line break is
        ' ignored.
        Input(FNo, Buf)
        FileClose(FNo)

        ' Under Resume Next, a failure in the open, read or close leaves Err.Number set and is
        ' detected here.
        If Err.Number <> 0 Then
            er = Err.Number
            MessageBox.Show("KSDX設定ファイルが読めません", "No." & CStr(er) & ErrorToString(er))
            er = 2
        Else
            Err.Clear()
            If Buf = "" Then
                er = 1
            Else
                outFileName = Buf
            End If
        End If
        On Error GoTo 0

    End Sub


    Public Sub ksdxPASSGet(ByRef er As Short)
        On Error Resume Next

        Dim FNo As Short
        Dim Buf As String
        '
        Buf = ""
        er = 0 'no error

        filename = ""
        FNo = FreeFile() ' 空いているファイル番号を取得
        FileOpen(FNo, KSDXpw, OpenMode.Input)
        Input(FNo, Buf)
        FileClose(FNo)
        If Err.Number <> 0 Then
            er = Err.Number
            MessageBox.Show("パスワードファイルが読めません", "No." & CStr(er) & ErrorToString(er))
            er = 2
        Else
            Err.Clear()
            If Buf = "" Then
                er = 1
            Else
                password = Buf
            End If
        End If
        On Error GoTo 0

    End Sub


    Private Shared Function CryptFile(ByVal filename As String, ByVal outFileName As String, ByVal password As String, ByVal bDecrypt As Boolean) As Boolean
        Dim bin As Byte()

        Dim hCryptProv As New IntPtr
        Dim hHash As New IntPtr
        Dim hKey As New IntPtr
        Dim binPass As Byte()
        Dim encoding As System.Text.Encoding
        Dim cnt As Integer

        Try
            bin = System.IO.File.ReadAllBytes(filename)
            If Not advAPI32.CryptAcquireContext(hCryptProv, Nothing, "Microsoft Enhanced Cryptographic Provider v1.0", 1, 0) Then
                If Not advAPI32.CryptAcquireContext(hCryptProv, Nothing, "Microsoft Enhanced Cryptographic Provider v1.0", 1 _
                                                                        , 8) Then
                    Return False
                End If
            End If
            If Not advAPI32.CryptCreateHash(hCryptProv, advAPI32.ALG_ID.CALG_MD5, IntPtr.Zero, 0, hHash) Then
                Return False
            End If

            '文字列をバイト型配列に変換する
            encoding = System.Text.Encoding.GetEncoding("Shift_JIS")
            ' Shift_JIS bytes are hashed, so the same password only yields the same key when
            ' encoded the same way.
            binPass = encoding.GetBytes(password)
            'ハッシュオブジェクトに文字列(パスワード)を登録
            If Not advAPI32.CryptHashData(hHash, binPass, binPass.Length, 0) Then
                Return False
            End If
            'ハッシュオブジェクトからセッションキーを生成する
            If Not advAPI32.CryptDeriveKey(hCryptProv, advAPI32.ALG_ID.CALG_RC4, hHash, 0, hKey) Then
                Return False
            End If
            'ここまではCryptEncryptもCryptDecrypも一緒
            'セッションキーを使って暗号化(復号化)する
            cnt = bin.Length
            '暗号化　true 最終ブロック
            If bDecrypt Then
                If Not advAPI32.CryptDecrypt(hKey, IntPtr.Zero, True, 0, bin, cnt) Then
                    Return False
                End If
            Else
                ' RC4 is a stream cipher, so the output has the same length as the input and fits
                ' in the same buffer.
                If Not advAPI32.CryptEncrypt(hKey, IntPtr.Zero, True, 0, bin, cnt, bin.Length) Then
                    Return False
                End If
            End If

            'データサイズが変わる可能性もある?
            '暗号化後のデータをファイルに書き込む
            '復号化なら元ファイルに復号化したデータ上書き
            System.IO.File.WriteAllBytes(outFileName, bin)

        Catch ex As Exception
            '読めない・書けないときも失敗を返す
            Return False
        Finally
            ' The handles are released in the reverse order of creation, even after an early
            ' Return False inside Try.
            If hHash <> IntPtr.Zero Then
                advAPI32.CryptDestroyHash(hHash)
            End If
            If hKey <> IntPtr.Zero Then
                advAPI32.CryptDestroyKey(hKey)
            End If
            If hCryptProv <> IntPtr.Zero Then
                advAPI32.CryptReleaseContext(hCryptProv, 0)
            End If
        End Try
        Return True
    End Function

End Class
