' Declares the emailList class, which has no members.
Imports System.Windows.Forms

Public Class emailList
End Class
