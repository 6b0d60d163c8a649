''' <summary>
''' The keypad ranges a serial or Ethernet base polls, one flag for each block of 100 keypads.
''' </summary>
Public Class PollingGroup
    Public Property OneToHundred As Boolean
    Public Property HundredOneToTwoHundred As Boolean
    Public Property TwoHundredOneToThreeHundred As Boolean
    Public Property ThreeHundredOneToFourHundred As Boolean
    Public Property FourHundredOneToFiveHundred As Boolean
End Class
