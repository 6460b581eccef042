''' <summary>
''' Fixed status messages for the stages of copying a policy, listed from getting the original
''' policy through copying notes and documents to packing results.
''' </summary>
Public Class CopyPolicyStatus
  Public Const GetOldPolicy As String = "Getting Original Policy"
  Public Const DetermineCopyType As String = "Determining Type of Copy"
  Public Const BuildNewPolicy As String = "Building New Policy"
  Public Const SaveNewPolicy As String = "Saving New Policy"
  Public Const CopyNotes As String = "Copying Notes"
  Public Const CopyDocuments As String = "Copying Documents"
  Public Const PackResults As String = "Packing Results"
End Class
