' Declares the application class, which adds no members or behavior of its own.
Imports TransferFunctions


Class App

End Class
