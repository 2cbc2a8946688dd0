''' <summary>
''' The progress dialog that ProgressBarControl shows on its own thread.
''' </summary>
Public Class FrmProgress

End Class
