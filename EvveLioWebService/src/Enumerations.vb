' Declares shared enumerations, most with explicit numbers, that other code stores or casts as
' integers. clsFunder, for one, casts integer IDs to Funder, so a member's number must stay fixed
' even if its name changes.
Option Strict On
Option Explicit On
Option Infer Off

Public Enum ActionType
    Add = 0
    Update = 1
End Enum

Public Enum AddressType
    Postal = 0
    Street = 1
End Enum


Public Enum BankingType
    NotApplicable = 0
    AutomatedBanking = 1
    MPP = 2
    NABTransact = 3
End Enum



''' <summary>
''' Only Active is numbered, so RunOff is 2 and InActive is 3. No member is 0, which is the default
''' of an unassigned EntityActivity variable.
''' </summary>
Public Enum EntityActivity
    Active = 1
    RunOff
    InActive
End Enum

Public Enum FunderClass
    AV = 1
    BF = 2
    BI = 3
    BON = 4
    BP = 5
    BU = 6
    CO = 7
    CP = 8
    CR = 9
    CRN = 10
    CTP = 11
    ''' <summary>
    ''' DO and IS are Visual Basic keywords, so these members need brackets.
    ''' </summary>
    [DO] = 12
    FD = 13
    FI = 14
    GL = 15
    GP = 16
    HH = 17
    [IS] = 18
    JAA = 19
    KI = 20
    MA = 21
    MAC = 22
    MAP = 23
    MC = 24
    ML = 25
    MO = 26
    MV = 27
    MVN = 28
    OT = 29
    OTN = 30
    PA = 31
    PF = 32
    PI = 33
    PIN = 34
    PL = 35
    PR = 36
    RU = 37
    SC = 38
    SR = 39
    TR = 40
    TX = 41
    UM = 42
    WA = 43
    WC = 44
    BFL = 45
    CRI = 46
    CRP = 47
    CVN = 48
    EE = 49
    IT = 50
    LL = 51
    MAR = 52
    MVC = 53
    SRL = 54
    STC = 55
    STR = 56
End Enum

''' <summary>
''' Numbers 2, 3, 13 and 14 have no member, yet casting them to Funder still succeeds, and
''' clsFunder.Code throws for them.
''' </summary>
Public Enum Funder
    Unknown = 0
    CentrepointAlliance = 1
    Hunter = 4
    Elantis = 5
    MacquariePacific = 6
    Principal = 7
    Attvest = 8
    Qpr = 9
    RedPlanet = 10
    Premium = 11
    PremiumPay = 12
    NorthState = 15
    InsurePremium = 16
End Enum

Public Enum ResponseType
    SmartOfficeClient
End Enum

''' <summary>
''' The values step by hundreds, so Success is 100 and a partial result is 200, not 1 and 2.
''' </summary>
Public Enum SmartOfficeError
    Success = 100
    PartialSuccess = 200
    [Exception] = 900
End Enum

Public Enum ASIC
    NotApplicable = 0
    Atypical = 1
    Customised = 2
    ForeignLaw = 3
    HighValueInsured = 4
End Enum

Public Enum Compliance
    Unknown = 0
    Retail = 1
    Wholesale = 2
End Enum

Public Enum HashMethod
    MD5 = 0
    SHA1 = 1
End Enum

Public Enum QlikSense
    None = 0
End Enum

Public Enum BusinessCode
    Other = 0
End Enum
