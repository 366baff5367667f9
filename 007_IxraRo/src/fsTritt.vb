''' <summary>
''' The licence number that the window's "Anmelden" (Form1.vb) hands to Customer_Register.
''' </summary>
Public Enum fsTritt
    Eins = 1
End Enum
