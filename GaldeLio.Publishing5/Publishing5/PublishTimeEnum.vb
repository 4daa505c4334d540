Namespace Publishing5
  ''' <summary>
  ''' When a published item goes public. Listen Again's .la5 files store these by name, under both
  ''' spellings: Immediate and Unlisted are the same values as Immediately and KeepUnlisted.
  ''' </summary>
  Public Enum PublishTimeEnum
    Immediately = 0
    KeepUnlisted = 1
    Scheduled = 2
    Immediate = Immediately
    Unlisted = KeepUnlisted
  End Enum
End Namespace
