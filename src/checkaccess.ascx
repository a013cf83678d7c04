<%@ Control AutoEventWireup="false" CodeBehind="checkaccess.ascx.vb" Inherits="obsaTro.checkaccess" %>
