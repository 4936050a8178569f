''' <summary>LastTextBox の保護メンバをテストに開くサブクラス</summary>
Public Class TestLastTextBox
    Inherits LastControl.LastTextBox

    ''' <summary>Windows と同じく、UTF-16 単位ごとに WM_CHAR を WndProc に送る</summary>
    Public Sub TypeText(ByVal strText As String)
        ' One WM_CHAR (&H102) is sent for each UTF-16 unit, so a surrogate pair arrives as two
        ' separate messages, the high half first.
        For Each chrUnit As Char In strText
            Dim m As Message = Message.Create(Me.Handle, &H102, New IntPtr(AscW(chrUnit) And &HFFFF), IntPtr.Zero)
            WndProc(m)
        Next
    End Sub

    ''' <summary>Windows の貼り付けと同じく、クリップボードに置いて WM_PASTE を WndProc に送る</summary>
    Public Sub PasteText(ByVal strText As String)
        ' The text goes on the real clipboard, so WM_PASTE (&H302) reads it there just as a user
        ' paste would.
        Clipboard.SetText(strText)
        Dim m As Message = Message.Create(Me.Handle, &H302, IntPtr.Zero, IntPtr.Zero)
        WndProc(m)
    End Sub

    ''' <summary>キーを ProcessCmdKey に渡す</summary>
    Public Function PressKey(ByVal keyData As Keys) As Boolean
        ' WM_KEYDOWN (&H100) carries only the key code. The Ctrl or Shift state reaches
        ' ProcessCmdKey through keyData.
        Dim m As Message = Message.Create(Me.Handle, &H100, New IntPtr(keyData And Keys.KeyCode), IntPtr.Zero)
        Return ProcessCmdKey(m, keyData)
    End Function

    ''' <summary>OnPaint の描画が、指定の色とフォントで Text を描いたものと同じか</summary>
    Public Function PaintsTextWith(ByVal clrFore As Color, ByVal fntText As Font) As Boolean
        ' Both bitmaps start white and are compared pixel by pixel, so size, colour, font and the
        ' (-1, 1) offset must all match OnPaint. blnDrawn also needs at least one pixel exactly in
        ' the fore colour, so two blank images never pass.
        Using bmpActual As New Bitmap(200, 40), bmpExpected As New Bitmap(200, 40)
            Using g As Graphics = Graphics.FromImage(bmpActual)
                g.Clear(Color.White)
                OnPaint(New PaintEventArgs(g, New Rectangle(0, 0, 200, 40)))
            End Using
            Using g As Graphics = Graphics.FromImage(bmpExpected), bshFore As New SolidBrush(clrFore)
                g.Clear(Color.White)
                g.DrawString(Me.Text, fntText, bshFore, -1, 1)
            End Using
            Dim blnDrawn As Boolean = False
            For x As Integer = 0 To 199
                For y As Integer = 0 To 39
                    If bmpActual.GetPixel(x, y) <> bmpExpected.GetPixel(x, y) Then
                        Return False
                    End If
                    blnDrawn = blnDrawn OrElse bmpActual.GetPixel(x, y).ToArgb() = clrFore.ToArgb()
                Next
            Next
            Return blnDrawn
        End Using
    End Function
End Class
