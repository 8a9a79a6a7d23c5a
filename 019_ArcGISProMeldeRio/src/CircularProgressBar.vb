''' <summary>
''' Spinner of the add-in's windows: the licence library's progress spinner under the add-in's namespace.
''' </summary>
Public Class CircularProgressBar
    Inherits LanviNia.CircularProgressBar
End Class
