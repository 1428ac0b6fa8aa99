''' <summary>
''' Declares thirteen enum codes, numbered 1 to 13, with no other members or behavior.
''' </summary>
Public Class CodeTable
    Public Enum Code
        Code1 = 1
        Code2 = 2
        Code3 = 3
        Code4 = 4
        Code5 = 5
        Code6 = 6
        Code7 = 7
        Code8 = 8
        Code9 = 9
        Code10 = 10
        Code11 = 11
        Code12 = 12
        Code13 = 13
    End Enum
End Class
