<% ' Placeholder for webroot.admin\shares.asp, the NAS's mended admin page, which is not in this project. %>
