' Adds no members of its own; VehicleUnit only inherits VU as it stands.
Option Explicit On
Option Strict On

Imports GARTENIA.RSADecrypt
Imports GARTENIA.Common
Imports GARTENIA.Strings

Public Class VehicleUnit
       Inherits VU
End Class
