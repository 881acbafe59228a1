' Stand-in for the PCSC.Iso7816 package, which the package registry here does not serve. It holds
' only the two types that IIso names; no card reader is reached through it.
Namespace PCSC.Iso7816
    Public Class CommandApdu
    End Class

    Public Interface IIsoReader
    End Interface
End Namespace
