Imports System.Data

Public Class FormTests

    <Fact>
    Sub CountdownAndProgress()
        Using f As FRM_Live = NovoForm()
            ' Both timers start, and Tempo_Live of "30000" milliseconds shows as 30 seconds.
            Chama(f, "TempoOFF", False)
            Assert.Equal(" Tempo: 30", f.gbStatus.Text)
            Assert.True(f.Timer1.Enabled And f.Timer2.Enabled)
            ' Each Timer2 tick takes one second off the countdown shown in the box.
            Chama(f, "Timer2_Tick", f, EventArgs.Empty)
            Assert.Equal(" Tempo: 29", f.gbStatus.Text)

            Dim fila As New DataSet
            fila.Tables.Add().Columns.Add("Nº Cupom")
            For cupom As Integer = 1 To 8
                fila.Tables(0).Rows.Add(cupom * 10)
            Next
            ' When True is passed with no queue, the box shows the capture message.
            Assert.True(CBool(Chama(f, "FrmBAR", True, Nothing, 0)))
            Assert.Equal(" Capturando cupons", f.gbStatus.Text)
            ' Row index 2 is the third of the eight rows, which is cupom 30. The bar is 3 × 100 /
            ' 8 = 37.5, which shows as 38.
            Assert.True(CBool(Chama(f, "FrmBAR", False, fila, 2)))
            Assert.Equal(" Cupom 30 | 3 de 8", f.gbStatus.Text)
            Assert.Equal(38, f.pbStatus.Value)
            ' While a receipt is shown the countdown does not touch the box.
            Chama(f, "Timer2_Tick", f, EventArgs.Empty)
            Assert.Equal(" Cupom 30 | 3 de 8", f.gbStatus.Text)
        End Using
    End Sub

    ''' <summary>The window's state once the window manager has had time to apply it.</summary>
    Private Shared Function Estado(ByVal f As Form) As FormWindowState
        ' The window manager applies the state change asynchronously. This loop pumps messages for
        ' up to three seconds until the state changes, and on timeout it returns the unchanged
        ' state.
        Dim fim As Date = Now.AddSeconds(3)
        Dim inicial As FormWindowState = f.WindowState
        While f.WindowState = inicial And Now < fim
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return f.WindowState
    End Function

    <Fact>
    Sub TrayMenuShowsTheWindowAndLeavesLive()
        ' There is no Using here because Sair disposes the form, and the test checks that itself.
        Dim f As FRM_Live = NovoForm()
        Chama(f, "Initializenotifyicon")
        Dim icone As NotifyIcon = CType(Campo(f, "_NotifyIcon"), NotifyIcon)
        Dim itens As Menu.MenuItemCollection = icone.ContextMenu.MenuItems
        Assert.Equal({"&Reenviar", "&Mostrar", "&Sair"}, itens.Cast(Of MenuItem).Select(Function(m) m.Text))

        ' Reenviar only shows a notice and changes nothing.
        Assert.Equal({"Função não disponível !"}, Mensagens(Sub() itens(0).PerformClick()))
        itens(1).PerformClick()
        Assert.True(f.Visible)
        ' Under Xvfb, Mono reports a maximized window as Normal whatever the window manager does, so the
        ' state that the form was given is read from Mono's own field.
        Assert.Equal(FormWindowState.Maximized, GetType(Form).GetField("window_state", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(f))

        ' Answering No leaves the timers running and the form alive. Answering Yes disposes the
        ' form and hides the tray icon.
        Assert.Equal({"Deseja encerrar o Live ?"}, Mensagens(Sub() itens(2).PerformClick(), DialogResult.No))
        Assert.True(f.Timer1.Enabled And f.Timer2.Enabled)
        Assert.False(f.IsDisposed)
        Mensagens(Sub() itens(2).PerformClick(), DialogResult.Yes)
        Assert.True(f.IsDisposed)
        Assert.False(icone.Visible)
    End Sub

    <Fact>
    Sub MinimizeButtonAndClosing()
        Dim f As FRM_Live = NovoForm()
        Chama(f, "Initializenotifyicon")
        f.Show()
        ' Minimizing is read back through Estado, so the asynchronous state change has time to
        ' arrive.
        f.btnMinimizar.PerformClick()
        Assert.Equal(FormWindowState.Minimized, Estado(f))
        f.Close()
        ' Closing the form must also hide the tray icon.
        Assert.False(CType(Campo(f, "_NotifyIcon"), NotifyIcon).Visible)
    End Sub

End Class
