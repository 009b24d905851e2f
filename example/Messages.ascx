<%@ Control Language="C#" Inherits="Welravia.Web.Base.CBaseUserControl" %>
<% foreach (Welravia.Web.Utils.cPageMessage message in Page.Messages) { %>
  <p class="message-<%= message.MessageType %>"><%= message.Message %></p>
<% } %>
