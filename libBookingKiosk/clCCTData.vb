''' <summary>
''' Data shared with the users of the ccTalk coin acceptor driver (clCCTMEICoinAcceptor).
''' </summary>
Public Class clCCTData

    ''' <summary>
    ''' The coins the kiosk's ccTalk acceptor knows. Each value is the coin id the acceptor reports as
    ''' result A in its buffered credit (header 229) events, so a reported id can be cast straight to
    ''' this enum. Ids 7 to 16 are not programmed and have no name here.
    ''' </summary>
    Public Enum CCTMEICoins As Integer
        One_Cent = 1
        Five_Cent = 2
        Ten_Cent = 3
        Quarter = 4
        Fifty_Cent = 5
        Dollar = 6
    End Enum

End Class
