''' <summary>
''' Button of a tab page that carries the action it stands for.
''' </summary>
Public Class ButtonDranolor
    Inherits Button

    Public Property ButtonType As ButtonTypeDranolor = ButtonTypeDranolor.None

    ''' <summary>
    ''' False while the link the button opens has no target.
    ''' </summary>
    Public Property isLinkActive As Boolean = True

End Class
