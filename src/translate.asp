<% ' Placeholder for webroot.admin\translate.asp, the NAS's mended admin page, which is not in this project. %>
