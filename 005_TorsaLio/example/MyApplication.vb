Namespace My
    ' The application framework opens MainForm and ends when it closes.
    Partial Friend Class MyApplication
        Public Sub New()
            MyBase.New(ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutdownStyle = ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            ' Where there is no WIA service (Mono), the WIA stand-in of stubs/wia is loaded in its
            ' place: the library creates its classes for the WIA class IDs.
            If Type.GetType("Mono.Runtime") IsNot Nothing Then Reflection.Assembly.Load("WiaStandIn")
            Me.MainForm = New MainForm()
        End Sub
    End Class
End Namespace
