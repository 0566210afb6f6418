''' <summary>
''' Which black pixels of a texture raster become transparent: none, only those connected to the
''' image border, or all of them (in the order of the texture transparency dialog's choices).
''' </summary>
Public Enum TextureBlackTransparency
    Off = 0
    BorderConnectedOnly = 1
    All = 2
End Enum
