''' <summary>
''' Exception that tells its catcher the error it stands for is already saved in the log,
''' so it is only rethrown or shown, not logged again.
''' </summary>
Public Class LogSavedException
    Inherits Exception

End Class
