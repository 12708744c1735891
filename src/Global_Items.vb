Option Explicit On
#Region "Imports"
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic
#End Region
