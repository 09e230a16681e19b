' Adds the public site domain to the partial shared constants module.
Namespace SelteRen
Partial Public Module SelteRen_CommonConst
    Public Const SelteRenDomain As String = "www.selteren.com"

End Module
End Namespace
