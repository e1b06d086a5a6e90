''' <summary>
''' Supported POS device models and bank kinds; their zero members are None and Dormenex.
''' </summary>
Public Enum Device
    None
    P400
End Enum

Public Enum BankType
    Dormenex
    MBank
End Enum
