' Four import modes, valued 0 to 3 in declaration order.
Namespace DALNOREL.GPS
Public Enum TypeImport
    Regroup
    UnParUn
    Correspondance
    GroupByMachine
End Enum
End Namespace
