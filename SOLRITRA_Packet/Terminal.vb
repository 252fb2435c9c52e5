''' <summary>
''' Main keeps a terminal window field (objTerminal) that no part of the program opens.
''' </summary>
Public Class Terminal
    Inherits System.Windows.Forms.Form
End Class
