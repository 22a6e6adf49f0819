''' <summary>
''' A selector receives the handler to call with the selected area.
''' </summary>
Public Delegate Sub PrintWindowSelectedHandler(area As RectangleF)
Public Delegate Sub PrintWindowSelectorHandler(onSelected As PrintWindowSelectedHandler)
