''' <summary>
''' Return codes of the procedures beside RETURN_* in Constants: Success and the refusals of a
''' check-out or a reservation, numbered after RETURN_UNKNOWN_PATRON_NAME.
''' </summary>
Public Enum SmallLibraryError
    Success = 0
    HasCopy = 1006
    AlreadyHasHold = 1007
    LimitExceeded = 1008
End Enum
