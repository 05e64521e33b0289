/* What the stream players need, filled in by HTTPSession when this file is served: the now-playing
   title, the host the browser reached the server by, and VLCSTREAMINGPORT. */
var nowplayingtitle = '<!--NOW PLAYING PLACEHOLDER-->';
var streamhost = '<!--SSL IP ADDRESS PLACEHOLDER-->';
var streamport = '<!--VLC PORT PLACEHOLDER-->';
