' Lists the selectable keyboard layouts, with designer category and description attributes.
Imports System.ComponentModel

' Our Keyboard Type
<Category("Keyboard Type"), Description("Type of keyboard to use")> _
Public Enum KeyboardLayout
    Standard = 0
    Alphabetical = 1
    Kids = 2
End Enum
