''' <summary>
''' A parameterless callback, such as the name preview update of frmSDNamer.
''' </summary>
Public Delegate Sub SignalCallback()
