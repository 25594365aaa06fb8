''' <summary>
''' Numeric keys for constants shared across applications, grouped into blocks by hundreds:
''' separators and limits at 1–7 and 100–104, defaults at 200, database field names at 300, registry
''' keys at 400, licence parameters at 500, then MMC, multisite, TECHLABO, admin and plugin blocks
''' from 1000 up. Every value is explicit, so declaration order never changes a number. Two members
''' given the same number would compare equal.
''' </summary>
Public Enum enuConstantesList

    ''' <summary>
    ''' The Jalralor block fills 1–7 with no gap, and the next block starts at 100.
    ''' </summary>
    JalralorDateTimeDoubleSeparator = 1
    JalralorLicenceKeySeparator = 2
    JalralorAdminClientInfosSeparator = 3
    JalralorAdminClientFinMessage = 4
    JalralorMonitorInfosSeparator = 5
    JalralorMonitorInfosSubSeparator = 6
    JalralorNbMinPerDay = 7
    ''' <summary>
    ''' Infos separators occupy 100–104, apart from the Jalralor separators at 1–7.
    ''' </summary>
    InfosGeneralSeparator = 100
    InfosItemsSeparator = 101
    InfosItemSeparator = 102
    InfosGeneralSeparator2 = 103
    InfosGeneralSeparator3 = 104

    ''' <summary>
    ''' Defaults take only 200–201, and database field names open a new hundred at 300.
    ''' </summary>
    DefaultWinsockPort = 200
    DefaultBddName = 201
    ''' <summary>
    ''' Field names run unbroken from 300 to 317, so the next free value in this block is 318.
    ''' </summary>
    BddPkClientFieldName = 300
    BddPkSiteFieldName = 301
    BddUrlBaseLicenceFieldName = 302
    BddServerNameFieldName = 303
    BddFictraPathFieldName = 304
    BddMediasPathFieldName = 305
    BddWinsockPortFieldName = 306
    BddLicAccessKeyFieldName = 307
    BddLicLicenceKeyFieldName = 308
    BddLicActivationKeyFieldName = 309
    BddBddVersionFieldName = 310
    BddBddSystemFieldName = 311
    BddServerSSPIFieldName = 312
    BddSSPICnxStringParameter = 313
    BddAutoDwlFieldName = 314
    BddAutoLogonFieldName = 315
    BddClientPersonalFolderFieldName = 316
    BddSystemStateFieldName = 317

    ''' <summary>
    ''' Registry keys and values run 400–418, while the TECHLABO registry keys sit apart at
    ''' 1500–1501.
    ''' </summary>
    RegKeyBddUserName = 400
    RegKeyBddPassword = 401
    RegKeyBddName = 402
    RegKeyBddServer = 403
    RegKeyIhmServerRootName = 404
    RegKeySockPortManagerName = 405
    RegKeyWinsockRootName = 406
    RegKeyBddSSPI = 407
    RegKeyBddPort = 408
    RegKeyValueLangue = 409
    RegKeyValueInstallPath = 410
    RegKeyMMCLocalServerRootName = 411
    RegKeyBddTimeOut = 412
    RegKeyValueDescription = 413
    RegKeyMMCServerListRootName = 414
    RegKeyMMCValueLicLoc = 415
    RegKeyValuePathInstallWWW = 416
    RegKeyIhmAdminAvanceName = 417
    RegKeyMEDIAplusRootName = 418

    ''' <summary>
    ''' Licence settings run 500–523 without a gap, and the blank line before 513 does not start a
    ''' new block.
    ''' </summary>
    LicenceNbMiniFieldsKey = 500
    LicenceNbMaxiFieldsKey = 501
    LicenceUboundLicKey = 502
    LicenceNbMinBetweenSynchro = 503
    LicenceNbMinMarge = 504
    LicenceEchecNbMinBeforeRetest = 505
    LicenceNbMinBeforeCheckAccessDenied = 506
    LicenceNbMinBeforeAccessKeyRenew = 507
    LicenceInetParamPkSite = 508
    LicenceInetParamPkClient = 509
    LicenceInetParamNomSite = 510
    LicenceInetParamNomResponsable = 511
    LicenceInetParamTelResponsable = 512

    LicenceInetParamEmailResponsable = 513
    LicenceInetParamMaxLicences = 514
    LicenceInetParamLicLimitedByClient = 515
    LicenceInetParamCommentaires = 516
    LicenceInetParamUsersList = 517
    LicenceInetParamCodeClient = 518
    LicenceInetParamPassword = 519
    LicenceInetMaxLenItemsList = 520
    LicenceInetParamBddVersion = 521
    LicenceInetParamBddSystem = 522
    LicenceInetParamCompatibleSystem = 523


    ''' <summary>
    ''' This is the only member at 1000.
    ''' </summary>
    MMC_LicencesREGValueShowType = 1000

    ''' <summary>
    ''' Multisite takes 2000–2002 and MultiAICC follows at 2003–2004 in the same run, so a new
    ''' multisite entry cannot use 2003.
    ''' </summary>
    Multisite_SectionBaseCookieName = 2000
    Multisite_SectionDefautName = 2001
    Multisite_FileName = 2002

    MultiAICC_FileName = 2003
    MultiAICC_SectionDefautName = 2004

    ''' <summary>
    ''' This block is declared after the 2000s but numbered 1500, which is allowed because each
    ''' value is explicit.
    ''' </summary>
    RegKeyTECHLABORootName = 1500
    RegKeyTECHLABOIHMServerRootName = 1501

    ''' <summary>
    ''' Admin parameter file entries start at 2100, which leaves 2005–2099 unassigned.
    ''' </summary>
    AdminParam_FileName = 2100
    AdminParam_SectionAvancesName = 2101


    '*************************************************************
    '7755 constantes pour la cohésion des travaux
    '*************************************************************
    ''' <summary>
    ''' Alerte levée quand l'évènement démarre en erreur
    ''' </summary>
    Plugin_ErrorAlert = 2500
    ''' <summary>
    '''  Alerte non levée quand l'évènement démarre sans erreur
    ''' </summary>
    Plugin_NoError = 2501
    ''' <summary>
    ''' The plugin separators take 2502–2505, right after the two alert states at 2500–2501.
    ''' </summary>
    Plugin_Separator_Major = 2502
    Plugin_Separator_Minor = 2503

    Plugin_Separator_SubMinor = 2504

    Plugin_Separator_SubMinor2 = 2505

End Enum
