<% ' Placeholder for webroot.admin\groups.asp, the NAS's mended admin page, which is not in this project. %>
