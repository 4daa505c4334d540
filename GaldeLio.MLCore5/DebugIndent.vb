''' <summary>
''' Tells a trace line to indent, outdent, reset nesting, or leave it alone.
''' </summary>
Public Enum DebugIndent
    None
    Indent
    Outdent
    ResetIndent
End Enum
