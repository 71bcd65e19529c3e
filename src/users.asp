<% ' Placeholder for webroot.admin\users.asp, the NAS's mended admin page, which is not in this project. %>
