@Code
    Layout = "~/Views/Shared/_Layout.vbhtml"
End Code
