''' <summary>
''' Five values separating active or expired annual and trial states from invalid data.
''' </summary>
Public Enum StatutLicenceLocale
    LicenceAnnuelleActive
    LicenceAnnuelleExpiree
    EssaiActif
    EssaiExpire
    DonneesInvalides
End Enum
