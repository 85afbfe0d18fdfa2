''' <summary>
''' Start of the program: App is the running bar that the note windows save through.
''' </summary>
Public Module Program
  Public App As MainApp

  Sub Main()
    App = New MainApp
    Application.Run(App)
  End Sub
End Module
