' Provides one lazily created shared object that returns fixed resource strings: a key name and
' four folder fragments, each starting with a backslash so it can be appended to a base path.
Imports Utilities.Contracts

Namespace OptionKeys
    Public Class ResourceKeys
        Implements IResourceKeys

        Private Shared _resourceKeys As IResourceKeys = Nothing

        Public Shared ReadOnly Property Instance As IResourceKeys
            Get

                ' The object is built on the first read of Instance, and every later read returns
                ' that same object.
                If _resourceKeys Is Nothing Then
                    _resourceKeys = New ResourceKeys
                End If

                Return _resourceKeys

            End Get
        End Property

#Region "IResourceKeys"

        Public ReadOnly Property DocuProResourcePath As String Implements Contracts.IResourceKeys.DocuProResourcePath
            Get
                ' This is a key name rather than a folder, unlike the backslash-prefixed fragments
                ' below.
                Return "resource_path"
            End Get
        End Property

        Public ReadOnly Property eRecordingSubPath As String Implements Contracts.IResourceKeys.eRecordingSubPath
            Get
                Return "\eRecording"
            End Get
        End Property

        Public ReadOnly Property ImageSubPath As String Implements Contracts.IResourceKeys.ImageSubPath
            Get
                ' Because the fragment starts with a separator, the base path must not end in one:
                ' "Base" & "\Images" gives "Base\Images".
                Return "\Images"
            End Get
        End Property

        Public ReadOnly Property LabelsSubPath As String Implements Contracts.IResourceKeys.LabelsSubPath
            Get
                Return "\Labels"
            End Get
        End Property

        Public ReadOnly Property ReceiptsSubPath As String Implements Contracts.IResourceKeys.ReceiptsSubPath
            Get
                Return "\Receipts"
            End Get
        End Property

#End Region

    End Class
End Namespace
