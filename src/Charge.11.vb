Namespace SIM
Partial Public Class Charge

End Class
End Namespace
