Namespace Global.myPractice.MPPresenter
    ''' <summary>The view that starts a Google sync: shows its progress and its end.</summary>
    Public Interface IGCal
        Sub UpdateUI(message As String)
        Sub SetGoogleSyncInProgress(inProgress As Boolean)
    End Interface
End Namespace
