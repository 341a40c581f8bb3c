''' <summary>
''' Holds one user record as ten read-write string properties with no logic, so callers must parse
''' or validate values such as actif themselves.
''' </summary>
Public Class UserClass
    Public Property id As String
    Public Property prenom As String
    Public Property nom As String
    Public Property adresse_mail As String
    Public Property login As String
    Public Property titre As String
    Public Property code_pin As String
    Public Property langue As String
    Public Property actif As String
    Public Property force_pin As String
End Class
