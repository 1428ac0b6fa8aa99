' Declares a public class with no members, fields or behaviour.
Option Explicit On
Option Strict On

Public Class EmptyModel

End Class
