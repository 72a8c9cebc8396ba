<%@ Page Language="VB" MasterPageFile="~/Masterpage.master" %>
<asp:Content ContentPlaceHolderID="ContentPlaceHolder1" runat="server"><p><%= Date.Now %></p></asp:Content>
