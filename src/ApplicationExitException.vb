''' <summary>
''' Exception whose message is always the fixed text "Application is exiting", with no state of its
''' own.
''' </summary>
Public Class ApplicationExitException
    Inherits ApplicationException
    Public Sub New()
        MyBase.New("Application is exiting")
    End Sub
End Class
