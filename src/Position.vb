' The position names that CCmdLineParser.GetPositionFeatureValue reads from the command line.
Enum Position
    left
    top
    right
    bottom
    center
End Enum
