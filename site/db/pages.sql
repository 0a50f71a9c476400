-- Example pages for the page store. Stored code writes " as ~~[CHAR34]~~ and ends lines in CR (\r).
insert into website (PageName, Code, Authorized_IPs, Hash) values
('hello', E'<html><body>\r<h1>Hello @@NAME@@!</h1>\r__LET GREETING = ~~[CHAR34]~~Welcome to the example site.~~[CHAR34]~~\r__WRITE GREETING\r</body></html>', '*', '')
on conflict (pagename) do nothing;
