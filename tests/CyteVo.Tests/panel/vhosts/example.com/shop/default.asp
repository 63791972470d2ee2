<% Response.Write("shop") %>
