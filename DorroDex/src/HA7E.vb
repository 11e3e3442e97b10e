''' <summary>
''' The single-bus serial adapter: the HA5's commands without the address character, at 9600
''' baud.
''' </summary>
Public Class HA7E
    Inherits HA5

    Public Sub New(ByVal portName As String)
        MyBase.New("", portName, 9600, False)
    End Sub
End Class
