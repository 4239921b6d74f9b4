''' <summary>
''' Extra settings as String arrays: name, then default value.
''' </summary>
Public Module JK_Module1
    Public DGV_Par_Dodatkowe As New ArrayList
End Module
