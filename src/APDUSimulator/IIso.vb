' Contract for obtaining an ISO 7816 reader and building its select-application and PIN-verify
' command APDUs.
Imports PCSC.Iso7816

Public Interface IIso
    Function GetReader(ByRef isSecureElement As Boolean) As IIsoReader
    Function GetSelectAppBytes(ByVal IsoReader As IIsoReader) As CommandApdu
    Function PINVerify(reader As IIsoReader, PIN As String) As CommandApdu
End Interface
