Option Strict Off
Option Explicit On
Imports System.Reflection

Module MainModule

    ''' <summary>
    ''' Process-wide values shared by every form; objects start as Nothing, Booleans as False.
    ''' </summary>
    Public rgpcaEnrollmentDefinitions As EnrollmentDefinitions
    Public rgpcaNornetroDefinitions As NornetroUpdateDefinitions
    Public rgpcaTouchSecureDefinitions As TouchSecureUpdateDefinitions
    Public Fig As Boolean
    Public s_domain As String
    Public servername As String
    Public First_time As Boolean
    Public helppage As String
End Module
