' Splits text held in text boxes into separate fields. Nyukintext and ZanKotext read TextBox1, and
' THkeba reads TextBox9. Each one finds Japanese label strings with InStr, cuts out the text after
' them with Mid and Left, and writes the trimmed pieces into other text boxes. The only state they
' share is those text boxes. A timer counts ticks, and sbURLcheck quits any shell window showing
' about:blank.
#Region "Imports"

Imports SHDocVw
Imports Microsoft.Win32
Imports System.Management
Imports System.Security.Principal
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Data.SqlServerCe
Imports System.Data.OleDb
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Math
Imports mshtml
#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox12 As System.Windows.Forms.TextBox

    ''' <summary>
    ''' InStr is 1-based and returns 0 when the label is absent. This routine has no error handler,
    ''' so a failing Mid or Left call raises to the caller.
    ''' </summary>
    Private Sub Nyukintext()
        '入金指示結果をテキストボックスに分ける
        Dim i, i1 As Integer
        Dim s As String = ""
        i = Len(TextBox1.Text)
        If InStr(TextBox1.Text, "入金指示結果") > 0 Then
            '入金指示結果
            i1 = InStr(TextBox1.Text, "入金指示結果")
            s = Mid(TextBox1.Text, i1, i - i1)
            '契約番号から前を削除
            i = Len(s)
            i1 = InStr(s, "契約番号")
            ' Skips the four label characters plus one more. For example, a label at position 1
            ' makes the slice start at position 6.
            s = Mid(s, i1 + 5, i - i1)
            '契約番号
            i = Len(s)
            i1 = InStr(s, "入金指示金額")
            ' TextBox2 gets whatever lies between the contract-number label and the 入金指示金額 label.
            TextBox2.Text = Trim(Strings.Left(s, i1 - 1))
            '円を削除
            s = Mid(s, i1 + 6, i - i1)
            i = Len(s)
            i1 = InStr(s, "円")
            ' Because the six-character 入金指示金額 label is skipped exactly, TextBox3 gets the text up
            ' to the first 円.
            TextBox3.Text = Trim(Strings.Left(s, i1 - 1))
            '入金指示金額
        End If
    End Sub
    Private Sub ZanKotext()
        '購入限度残高取得

        On Error Resume Next

        Dim i, i1 As Integer
        Dim s As String = ""
        i = Len(TextBox1.Text)
        ' The five-character 購入限度額 label is skipped exactly, so s begins right after it.
        If InStr(TextBox1.Text, "購入限度額") > 0 Then
            i1 = InStr(TextBox1.Text, "購入限度額")   '購入限度額
            s = Mid(TextBox1.Text, i1 + 5, i - i1)
            '購入限度額の前を消す
            i = Len(s)
            s = Trim(Strings.Left(s, i))
            i = Len(s)
            i1 = InStr(s, "円")
            ' Takes the text before 円 and then strips commas. For example, "1,000円" gives "1000".
            TextBox7.Text = Trim(Strings.Left(s, i1 - 1))
            '円を削除
            TextBox7.Text = Replace(TextBox7.Text, ",", "", Compare:=CompareMethod.Binary)
            ',を消す
            '購入金額の後、
            i = Len(s)
            i1 = InStr(s, "購入可能ベット数")    '購入可能ベット数
            ' Skips the eight-character label. TextBox12 then keeps only the next six characters,
            ' trimmed and without commas, so "1,234" gives "1234".
            s = Mid(s, i1 + 8, i - i1)
            '購入可能ベット数の後を消す
            TextBox12.Text = Trim(Strings.Left(s, 6))
            '購入可能ベット数
            TextBox12.Text = Replace(TextBox12.Text, ",", "", Compare:=CompareMethod.Binary)
            ',を消す
        End If
    End Sub
    Private Sub THkeba()
        '契約番号一覧から前のプレイ対象回数取得
        On Error Resume Next

        Dim i, i1 As Integer
        Dim s As String = ""
        i = Len(TextBox9.Text)
        If InStr(TextBox9.Text, "契約番号一覧") > 0 Then

            i1 = InStr(TextBox9.Text, "契約番号一覧")
            s = Mid(TextBox9.Text, i1 + 5, i - i1)
            '契約番号の一覧取得
            '契約番号の後、
            i1 = InStr(s, "契約番号")    '契約番号
            s = Mid(s, i1 + 5, i - i1)
            ''契約番号の後、
            i1 = InStr(s, "前の契約番号")
            ' TextBox5 gets the text between the first 契約番号 after the list heading and the
            ' following 前の契約番号.
            TextBox5.Text = Strings.Left(s, i1 - 1) '契約番号から前の番号をTextBox5に入れる
            '文字列から空白を取り除く
            TextBox5.Text = Trim(TextBox5.Text)
        End If
    End Sub

    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        ' Val turns non-numeric or empty text into 0, so the count restarts at 1.
        TimeCount.Text = Val(TimeCount.Text) + 1
    End Sub

    Private Sub sbURLcheck()
        '全てのinternet explorerが解放されているかチェックする  ""Uses SHDocVw.dll
        Dim ObjIE As SHDocVw.WebBrowser
        Dim ObjShells As SHDocVw.ShellWindows
        Try
            '-- 起動中のInternet Explorerオブジェクトで ブランク（about:blank)を指定している場合閉じる 
            ObjShells = New SHDocVw.ShellWindows
            If ObjShells.Count = 0 Then
                '-- 起動中のInternet Explorerが存在しない
            Else
                ' ShellWindows lists the open shell windows, and only those whose URL is exactly
                ' about:blank are quit.
                For Each ObjIE In ObjShells
                    If ObjIE.LocationURL = "about:blank" Then
                        ObjIE.Quit()
                    End If
                Next
            End If
            ObjShells = Nothing
            ObjIE = Nothing

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


End Class
