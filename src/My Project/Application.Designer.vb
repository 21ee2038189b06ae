Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Venta_Ultimo_Item.frmPrincipal
        End Sub
    End Class
End Namespace
