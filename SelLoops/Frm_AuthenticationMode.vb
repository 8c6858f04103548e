''' <summary>
''' How the forms log in to an OPC UA server. The values are those of the OPC UA client's AuthenticationMode,
''' to which the forms pass them.
''' </summary>
Public Enum Frm_AuthenticationMode
    FAM_ANONYMOUS = 0
    FAM_USER = 1
End Enum
