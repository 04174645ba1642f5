' Plays the practice program's part, and no more: its settings and data layer, a view that prints, one job of
' MPGCal.Main. Usage: Example.exe USERID authorize|token|exists|sync|clear|add GUID|delete GUID
Imports System.Configuration
Imports System.Threading
Imports System.Windows.Forms
Imports DevExpress.Xpo
Imports myPractice.MPPresenter

Module Program
    Private ReadOnly Finished As New ManualResetEvent(False)

    Private Class PrintingView
        Implements IGCal
        Public Sub UpdateUI(message As String) Implements IGCal.UpdateUI
            Console.WriteLine(message)
        End Sub
        Public Sub SetGoogleSyncInProgress(inProgress As Boolean) Implements IGCal.SetGoogleSyncInProgress
            If Not inProgress Then Finished.Set()
        End Sub
    End Class

    Sub Main(args As String())
        XpoDefault.DataLayer = XpoDefault.GetDataLayer(ConfigurationManager.ConnectionStrings("MPGCal").ConnectionString)
        Using gcal As New MPGCal.Main(CInt(args(0)), New PrintingView(), True)
            Select Case args(1)
                Case "authorize"
                    ' The user gives access on the consent page and closes it; here it closes after a few seconds.
                    ' Its address is logged to gcallog.txt on the Desktop.
                    Dim closer As New Windows.Forms.Timer With {.Interval = 3000, .Enabled = True}
                    AddHandler closer.Tick, Sub()
                                                closer.Stop()
                                                Console.WriteLine("Closing " & Application.OpenForms(0).Text)
                                                Application.OpenForms(0).Close()
                                            End Sub
                    gcal.RequestAccessCode()
                Case "token"
                    Console.WriteLine(gcal.GetTokenFromAccessCode())
                Case "exists"
                    Console.WriteLine(gcal.GCalExists())
                Case "delete"
                    gcal.DeleteAppointment(Guid.Parse(args(2)))
                    If gcal.ErrorMsg <> "" Then Console.WriteLine(gcal.ErrorMsg)
                Case "sync", "clear", "add"
                    If args(1) = "add" Then gcal.AddOrUpdateAppointment(Guid.Parse(args(2))) Else gcal.ProcessCal(args(1) = "clear")
                    If gcal.GSyncEnabled Then Finished.WaitOne() Else Console.WriteLine("Google sync is off for this user")
            End Select
        End Using
    End Sub
End Module
