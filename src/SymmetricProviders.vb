''' <summary>
''' The encryption algorithms a key card can name, with the values KeyCard stores.
''' </summary>
Public Enum SymmetricProviders As Short
    DotNet_RC2 = KeyCard.KEYCARD_ALGORITHM_RC2_MD5
    DotNet_AES = KeyCard.KEYCARD_ALGORITHM_AES_SHA256
End Enum
