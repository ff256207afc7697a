Namespace InternetTime

#Region " Structures "

''-----------------------------------------------------------------------------
'' Leap indicator field values
''-----------------------------------------------------------------------------
Public Enum _LeapIndicator As Integer
    ''' <summary>
    ''' The leap indicator is a two-bit field, so these four values cover every possible reading.
    ''' </summary>
    NoWarning = 0
    ''' <summary>
    ''' The day's last minute gains a second.
    ''' </summary>
    LastMinute61 = 1
    LastMinute59 = 2
    ''' <summary>
    ''' Alarm means the server's clock is unsynchronised.
    ''' </summary>
    Alarm = 3
End Enum

''-----------------------------------------------------------------------------
'' Mode field values
''-----------------------------------------------------------------------------
Public Enum _Mode As Integer
    SymmetricActive = 0
    SymmetricPassive = 1
    Client = 2
    Server = 3
    Broadcast = 4
    Unknown = 5
End Enum

''-----------------------------------------------------------------------------
'' Stratum field values
''-----------------------------------------------------------------------------
Public Enum _Stratum As Integer
    Unspecified = 0
    PrimaryReference = 1
    SecondaryReference = 2
    Reserved = 3
End Enum

#End Region

End Namespace
