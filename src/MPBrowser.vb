''' <summary>Shows Google's consent page, where the user lets MPGCal use their calendar.</summary>
Public Class MPBrowser
End Class
