' The address module; the screens create it and call none of its members.
Public Class DAL_Address
End Class
