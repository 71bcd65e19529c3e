<% ' Placeholder for webroot.admin\lib\groups_lib.asp, the NAS's mended admin page, which is not in this project. %>
