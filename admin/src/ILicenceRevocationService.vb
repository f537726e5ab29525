''' <summary>
''' Declares the check of licence details against a list of revoked licences.
''' </summary>
Interface ILicenceRevocationService
    Function CheckLicence(details As LicenceDetails, rl As license.RevokedLicences) As license.RevokedLicences
End Interface
