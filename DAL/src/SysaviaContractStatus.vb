''' <summary>
''' The values of contract.status; a new contract starts at OK (0).
''' </summary>
Public Enum SysaviaContractStatus
    OK = 0
    NewContract = 1
    Internal = 2
    Expired = 3
End Enum
