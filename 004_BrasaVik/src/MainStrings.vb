' Holders of the Main form's hidden strings and pictures. They decode nothing: a call returns its text as given, a
' shown or compared text is "", a name the code needs to work (a registry key, a value, a process, an address) is
' the member's own identifier, and a picture is the placeholder art.

Friend NotInheritable Class au
    Friend Shared Function aja(text As String, n As Integer) As String
        Return text
    End Function
End Class

Friend NotInheritable Class gs
    Friend Const nn As String = ""
    Friend Const nq As String = ""
    Friend Const ut As String = ""
    Friend Const uu As String = ""
    Friend Const uv As String = "uv"
    Friend Const uw As String = "uw"
    Friend Const uz As String = ""
    Friend Const va As String = ""
    Friend Const vb As String = ""
    Friend Const vc As String = "https://www.product.example/vc"
    Friend Const vd As String = "vd"
    Friend Const vg As String = ""
    Friend Const xe As String = ""
    Friend Const when_pc_is_unsecure As String = ""
End Class

Friend NotInheritable Class am
    Friend Shared ReadOnly Property ts As Image
        Get
            Return My.Resources.ScanAllowRed
        End Get
    End Property

    Friend Shared ReadOnly Property tt As Icon
        Get
            Return My.Resources.ZeroPointActive
        End Get
    End Property
End Class
