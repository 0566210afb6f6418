''' <summary>
''' Lists the four view kinds a ViewState can hold; ViewState defaults to XY.
''' </summary>
Public Enum TipoVista
    XY
    XZ
    YZ
    D3
End Enum
