<% ' Placeholder for webroot.admin\lib\shares_lib.asp, the NAS's mended admin page, which is not in this project. %>
