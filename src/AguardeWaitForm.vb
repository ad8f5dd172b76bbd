''' <summary>
''' Wait window shown by SplashScreenManager.ShowForm while the program works; it has no logic of
''' its own and is closed by SplashScreenManager.CloseForm.
''' </summary>
Public Class AguardeWaitForm

End Class
