''' <summary>Log entry IDs that the code names instead of writing the number (the same IDs other log calls write as numbers).</summary>
Public Enum LogEntryTypeId
    ''' <summary>A Dynamic Query parameter could not be previewed (its connection marker was not resolved).</summary>
    DynamicQueryFailedPreview = 28894
End Enum
