''' <summary>
''' Chooses whether scaling counts blocks per pixel or pixels per block.
''' </summary>
Friend Enum ScaleMode
    BlocksPerPixel
    PixelsPerBlock
End Enum
