' Holds a single settings flag, full_screen, which defaults to off.
Imports System.Xml.Serialization
Public Class DeclarativeSettings
	Public full_screen As Boolean = False



End Class
