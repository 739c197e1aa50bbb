''' <summary>
''' The SQL login dialog that GetLogin shows when the automatic connection attempts fail. The
''' buttons close it through their DialogResult; GetLogin reads the boxes.
''' </summary>
Public Class Login

End Class
