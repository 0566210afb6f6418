Partial Public Class LithologyModelDialog
    Inherits ParameterWindow

End Class
