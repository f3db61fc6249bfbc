''' <summary>
''' Declares the application class App, which has an empty body.
''' </summary>
Class App

End Class
