/* SpiffCast page script, linked from every page: the functions that the server's generated HTML
   (HTTPSession.vb) calls, each done through the server's own URLs and args. An arg rides on the
   query of any request: HTTPSession queues it for WebServer.ProcessSingleArg. */

var bandwidthkbps = 1000; // the client's bandwidth in kbit/s: streamvideo's fifth field
var menu = window;        // the pages open without a frame set: top.menu is the page itself
var positiontimer = null;
var playlist = [];
var helptopics = {
    mediaplayer: 'The player fills its buffer for a few seconds before the video starts. If it stops to buffer often, stop it and wait a little, or pick the video again.'
};

async function get(url) {
    var answer = await fetch(url, { cache: 'no-store' });
    return answer.text();
}

function sendarg(arg) {
    return get('/scripts/spiffcast.js?' + arg);
}

// An optionArrayToXML answer: <option value='VALUE'>NAME</option>...
function options(xml) {
    var list = [], parts = xml.split('</option>');
    for (var i = 0; i < parts.length - 1; i++) {
        var end = parts[i].lastIndexOf("'>");
        list.push({ name: parts[i].substring(end + 2), value: parts[i].substring(parts[i].indexOf("value='") + 7, end) });
    }
    return list;
}

function setloading(text) {
    var span = document.getElementById('loadingtext');
    if (span) span.textContent = text;
}

// Songs: KEY.xml (or a saved playlist) is XSPF; its locations play one after another.
async function play(url) {
    var doc = new DOMParser().parseFromString(await get(url), 'application/xml');
    playlist = Array.from(doc.getElementsByTagName('location'), function (l) { return '/' + l.textContent; });
    playnext();
}

function playnext() {
    var audio = document.getElementById('audioplayer');
    if (!audio) {
        audio = document.createElement('audio');
        audio.id = 'audioplayer';
        audio.controls = true;
        audio.onended = playnext;
        document.body.insertBefore(audio, document.body.firstChild);
    }
    if (playlist.length > 0) {
        audio.src = playlist.shift();
        audio.play();
    }
}

// Editing: a song's tags (audiomediainfo.xml) or a video's info (videomediainfo.xml).
async function edititem(key) {
    var fields = options(await get('audiomediainfo.xml?key=' + encodeURIComponent(key)));
    if (fields.length > 0) {
        editform(key, 'saveaudiomediainfo', 'audioartselect.htm', fields, options(await get('musicgenres.xml')));
    } else {
        editform(key, 'savevideomediainfo', 'videoartselect.htm', options(await get('videomediainfo.xml?key=' + encodeURIComponent(key))), []);
    }
}

function editform(key, savearg, artpage, fields, genres) {
    closeeditform();
    var form = document.createElement('form');
    form.id = 'editform';
    fields.forEach(function (field) {
        var input;
        if (field.name == 'Genre') {
            input = document.createElement('select');
            if (!genres.some(function (g) { return g.value == field.value; })) genres.push({ name: field.value, value: field.value });
            genres.forEach(function (g) { input.add(new Option(g.name, g.value)); });
        } else {
            input = document.createElement('input');
        }
        input.name = field.name;
        form.append(field.name, document.createElement('br'), input, document.createElement('br'));
        input.value = field.value;
    });
    form.insertAdjacentHTML('beforeend', '<a href="#">Find a picture...</a><br /><input type="submit" value="Save" /> <input type="button" value="Cancel" />');
    form.querySelector('a').onclick = function () { window.open(artpage + '?key=' + encodeURIComponent(key)); return false; };
    form.querySelector('input[type=button]').onclick = closeeditform;
    form.onsubmit = function () {
        var xml = '';
        fields.forEach(function (field) { xml += "<option value='" + form.elements[field.name].value + "'>" + field.name + '</option>'; });
        sendarg(savearg + '=' + encodeURIComponent(key + '<DELIM>' + xml + '<DELIM>')).then(function () {
            closeeditform();
            setTimeout(function () { location.reload(); }, 1000);
        });
        return false;
    };
    document.body.appendChild(form);
}

function closeeditform() {
    var form = document.getElementById('editform');
    if (form) form.remove();
}

function editGoLite(button) {
    button.className = 'editbutton editbuttonlite';
}

function editGoDim(button) {
    button.className = 'editbutton';
}

// The art-select pages: the server gives the picture's URL already URL-encoded.
async function savependingart(key, url, source) {
    await sendarg('setpendingalbumart=' + encodeURIComponent(key + '<DELIM>') + url + encodeURIComponent('<DELIM>' + source));
    alert('The picture is taken when the item is next saved.');
    if (window.opener) window.close();
}

function settheme(name) {
    document.cookie = 'themename=' + name + '; path=/; max-age=31536000';
    location.reload();
}

// Streaming: streamvideo=KEY_PAYLOAD_WIDTH_HEIGHT_BANDWIDTH, the payload naming a line of
// Tools\vlccommands.txt (container-encoding-bitrate type-quality); KEY live streams VIDEOSOURCE.
async function openplayer(key, quality, width, height, flash, bandwidth) {
    var payload = (flash ? 'FLASH-' : 'WM-') + (key == 'live' ? 'LIVE' : flash ? 'FLV' : 'WMV') + '-VBR-' + quality;
    setloading('Starting the stream...');
    await sendarg('streamvideo=' + [key, payload, width, height, bandwidth].join('_'));
    setTimeout(function () {
        setloading('');
        if (flash) {
            showvideo('dynamicflash.flv');
        } else {
            location.href = location.protocol == 'https:' ? 'nowplaying_ssl.asx' : 'nowplaying.asx';
        }
        watchposition();
    }, 3000);
}

function openflashplayerdirect() {
    showvideo(document.getElementById('videoplayer').getAttribute('data-direct'));
}

function showvideo(src) {
    var video = document.getElementById('videoplayer');
    video.src = src;
    video.play();
}

function sendplaytostreamer() {
    sendarg('resumestreaming=1');
}

function sendpausetostreamer() {
    sendarg('pausestreaming=1');
}

function sendstoptostreamer() {
    clearInterval(positiontimer);
    sendarg('stopstreaming=1');
    var video = document.getElementById('videoplayer');
    if (video) video.removeAttribute('src');
}

// The seek slider: 0 to 100 percent; VLC's position is a fraction.
function watchposition() {
    clearInterval(positiontimer);
    positiontimer = setInterval(async function () {
        var position = options(await get('streamerposition.xml')), slider = document.getElementById('slider-input-1');
        if (position.length > 0 && slider) slider.value = Math.round(parseFloat(position[0].value) * 100);
    }, 5000);
}

window.addEventListener('DOMContentLoaded', function () {
    var slider = document.getElementById('slider-input-1');
    if (slider) {
        slider.type = 'range';
        slider.min = 0;
        slider.max = 100;
        slider.value = 0;
        slider.onchange = function () { sendarg('streamseek=' + slider.value); };
    }
});

// Playlists: the song keys on the page, saved in chunks (the server joins the DATA it gets, so
// each chunk ends with a comma). The server URL-decodes NAME twice, so it is encoded twice.
async function addalltoplaylist() {
    var keys = Array.from(document.querySelectorAll('a.makedrag'), function (a) { return a.id; });
    var name = keys.length > 0 ? prompt('Name of the new playlist:', '') : '';
    if (!name) return;
    await get('saveplayliststart.xml');
    for (var i = 0; i < keys.length; i += 20) {
        await get('saveplaylistaddsongs.xml?DATA=' + keys.slice(i, i + 20).join(',') + ',');
    }
    var result = options(await get('saveplaylistcomplete.xml?NAME=' + encodeURIComponent(encodeURIComponent(name))));
    alert(result.length > 0 && result[0].value == 'TRUE' ? 'Playlist saved.' : 'The playlist could not be saved.');
}

function songsearch() {
    var text = prompt('Search songs for:', '');
    if (text) location.href = 'songs.htm?search=' + encodeURIComponent(text);
}

function helpshowtopic(topic) {
    alert(helptopics[topic] || topic);
}

// AddMenu's tabs: a tab whose rel names a drop menu opens it below the tab.
var tabdropdown = {
    init: function (id, selected) {
        Array.from(document.getElementById(id).getElementsByTagName('a')).forEach(function (tab) {
            var drop = document.getElementById(tab.getAttribute('rel'));
            if (!drop) return;
            tab.onclick = function (e) {
                var open = drop.style.display == 'block';
                tabdropdown.hide();
                if (!open) {
                    var box = tab.getBoundingClientRect();
                    drop.style.left = (box.left + window.scrollX) + 'px';
                    drop.style.top = (box.bottom + window.scrollY) + 'px';
                    drop.style.display = 'block';
                }
                e.stopPropagation();
                return false;
            };
        });
        document.addEventListener('click', tabdropdown.hide);
    },
    hide: function () {
        document.querySelectorAll('.dropmenudiv_a').forEach(function (drop) { drop.style.display = 'none'; });
    }
};
