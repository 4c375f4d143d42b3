' Replacement of the maker's tsl5 library: only the members the program calls.
Public Class crypt
End Class
