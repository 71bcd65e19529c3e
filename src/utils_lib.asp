<% ' Placeholder for webroot.admin\lib\utils_lib.asp, the NAS's mended admin page, which is not in this project. %>
