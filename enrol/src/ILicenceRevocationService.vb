''' <summary>
''' Declares a check that takes licence details and a revoked-licence list, and returns such a list.
''' </summary>
Friend Interface ILicenceRevocationService
    Function CheckLicence(ByVal details As LicenceDetails, ByVal rl As license.RevokedLicences) As license.RevokedLicences
End Interface
