''' <summary>
''' Lists five named versions as consecutive integers from zero, starting with Original.
''' </summary>
Public Enum AGASVersion
    Original = 0
    V18 = 1
    V21_KTM = 2
    V22 = 3
    V23_REMASTERED = 4
End Enum
