''' <summary>
''' Four time zone kinds: unspecified, UTC, local west or east of UTC.
''' </summary>
Friend Enum ParserTimeZone
    Unspecified
    Utc
    LocalWestOfUtc
    LocalEastOfUtc
End Enum
