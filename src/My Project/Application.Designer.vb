Namespace My
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            ' Under Mono, GDI text rendering leaves Form2's bordered AutoSize labels blank.
            System.Windows.Forms.Application.SetCompatibleTextRenderingDefault(True)
            Me.MainForm = Global.eBankMWDataGeneration.Form2
        End Sub
    End Class
End Namespace
