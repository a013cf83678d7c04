<%@ Control AutoEventWireup="false" CodeBehind="verifyadmin.ascx.vb" Inherits="obsaTro.verifyadmin" %>
