Imports System.Data
Imports System.Windows.Resources
Imports System.Xml.Serialization
Imports NAudio
Imports Newtonsoft.Json.Bson
Imports Wpfhomestudy35.ModBasic

Namespace Tset
Module Mod_Tset

    Public LoginStartTime As Date
    Public academyidx_Tot As String
    Public user_idx As String
    Public mypoint As UInt32
    Public todaypoint As UInt32
    Public TeacherMode As Boolean

    Public MydtrTot1 As DataRow
    Public stuarry(), stuarry2(), stuarry3(), stuarry4(), stuarry5(), stuarry6(), stuarry7(), stuarry8(), stuarry9() As String
    Public wp As wordpractice

End Module
End Namespace
