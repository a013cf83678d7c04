''' <summary>
''' Declares no members, so all it does comes from verifyadmin.
''' </summary>
Public Class checkaccess
    Inherits verifyadmin

End Class
