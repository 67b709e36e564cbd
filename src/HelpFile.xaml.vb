Partial Public Class HelpFile

End Class
