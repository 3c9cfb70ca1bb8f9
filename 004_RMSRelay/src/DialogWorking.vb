''' <summary>
''' Adds no behavior; the designer half sets up this always-on-top wait-cursor dialog.
''' </summary>
Public Class DialogWorking

End Class
