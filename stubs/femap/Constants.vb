' Stand-in for FEMAP's API, not FEMAP: the entity types and return codes that CheckElems uses.
Public Enum zDataType
    FT_ELEM
End Enum

Public Enum zReturnCode
    FE_OK
    FE_FAIL
End Enum
