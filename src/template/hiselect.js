// The script of HiSelect's pages, for the IE engine that WebBrowser hosts. The program fills the body with
// a view after the page has loaded (and go('setting') replaces it), so the view that is present is filled
// in once it is there. window.external is the program's mainFrm.
var act = null, cfg = null, candidates = null, winners = {}, current = null, timer = null;
var pgNbr = 1, pgCount = 1, pgSize = 12, imported = 0;
var drawStatus = 1, statusMsg = '';
var views = { entry: initEntry, setting: initSetting, actlist: initActlist, actwelcome: initActwelcome };
var shown = null;

function $(id) { return document.getElementById(id); }

function esc(s) {
    return String(s == null ? '' : s).replace(/&/g, '&amp;').replace(/</g, '&lt;').replace(/"/g, '&quot;');
}

setInterval(function () {
    for (var id in views) {
        if ($(id) && $(id) !== shown) {
            shown = $(id);
            views[id]();
        }
    }
}, 100);

// Start page
function initEntry() {
    setStatus(1, '');
    $('actState').innerHTML = window.external.getActivationStatus() ? '已激活' : '未激活';
}

// Registration
function initSetting() {
    setStatus(0, '');
    $('maccode').innerHTML = esc(window.external.getMaccode());
    $('ip').innerHTML = esc(window.external.getIP()) || '未连接无线网络';
}

function activate() {
    var ok = window.external.activateHi($('actcode').value.replace(/^\s+|\s+$/g, ''), true);
    $('actResult').innerHTML = ok ? '激活成功' : '激活码无效';
}

// Activities
function initActlist() {
    setStatus(1, '');
    var acts = JSON.parse(window.external.getActivities(true)), html = '<table>';
    for (var i = 0; i < acts.length; i++) {
        var a = acts[i];
        html += '<tr><td><input id="name' + a.key + '" value="' + esc(a.name) + '"></td>' +
            '<td><input id="desc' + a.key + '" value="' + esc(a.description) + '"></td>' +
            '<td><button onclick="openAct(' + a.key + ')">打开</button> <button onclick="saveAct(' + a.key + ')">保存</button> ' +
            '<button onclick="delAct(' + a.key + ')">删除</button></td></tr>';
    }
    $('acts').innerHTML = acts.length ? html + '</table>' : '还没有活动';
}

function openAct(key) {
    window.external.selectAct(key);
    location.href = 'welcomepg.html';
}

function saveAct(key) {
    window.external.saveActname(key, $('name' + key).value, $('desc' + key).value);
    initActlist();
}

function delAct(key) {
    if (confirm('删除这个活动和它的候选人？')) {
        window.external.delActivity(key);
        initActlist();
    }
}

function createAct() {
    if (!$('newName').value) return;
    var json = JSON.stringify({ type: parseInt($('newType').value, 10) || 0, name: $('newName').value, description: $('newDesc').value });
    window.external.createActivity(json);
    initActlist();
}

// The open activity
function initActwelcome() {
    act = JSON.parse(window.external.getCurrentactivity());
    cfg = JSON.parse(window.external.getConfig('0'));
    winners = {};
    $('actName').innerHTML = esc(act.name);
    var fonts = JSON.parse(window.external.chooseFont());
    for (var i = 0; i < fonts.length; i++) $('fontFamily').options.add(new Option(fonts[i], fonts[i]));
    showConfig();
    showPage(1);
    loadCandidates();
    setStatus(2, act.name);
}

function showConfig() {
    var f = cfg.font, s = $('drawName').style;
    $('fontFamily').value = f.font_family;
    $('fontSize').value = f.font_size;
    $('music').innerHTML = esc(cfg.music) || '无';
    s.fontFamily = f.font_family;
    s.fontSize = f.font_size + 'pt';
    s.fontWeight = f.bold ? 'bold' : 'normal';
    s.fontStyle = f.italic ? 'italic' : 'normal';
    s.textDecoration = (f.underline ? 'underline ' : '') + (f.strikeout ? 'line-through' : '') || 'none';
}

function pickMusic() {
    var file = window.external.chooseFile('音乐文件|*.mp3;*.wma;*.wav');
    if (file) {
        cfg.music = file;
        $('music').innerHTML = esc(file);
    }
}

function saveConfig() {
    cfg.font.font_family = $('fontFamily').value;
    cfg.font.font_size = parseFloat($('fontSize').value) || cfg.font.font_size;
    window.external.saveSetting(act.key, JSON.stringify(cfg));
    showConfig();
}

function showPage(n) {
    var page = JSON.parse(window.external.getPeoplepage(act.key, n, pgSize)), html = '';
    for (var i = 0; i < page.peoples.length; i++) {
        var p = page.peoples[i];
        html += '<div style="display:inline-block;width:120px;margin:4px;text-align:center;vertical-align:top">' +
            '<img src="' + esc(p.photo) + '" style="width:100px;height:100px"><br>' + esc(p.name) +
            '<br><span title="' + esc(p.complete_note) + '">' + esc(p.note) + '</span><br>' +
            '<label><input type="checkbox" onclick="black(' + p.id + ', this.checked)"' + (p.black ? ' checked' : '') + '>黑名单</label></div>';
    }
    pgNbr = n;
    pgCount = page.pgCount;
    $('people').innerHTML = html;
    $('pageInfo').innerHTML = '第 ' + n + ' / ' + Math.max(pgCount, 1) + ' 页，共 ' + page.total + ' 人';
}

function turnPage(step) {
    if (pgNbr + step >= 1 && pgNbr + step <= pgCount) showPage(pgNbr + step);
}

function black(id, on) {
    window.external.switchBlack(id, on ? 1 : 0);
    for (var i = 0; candidates && i < candidates.length; i++) {
        if (candidates[i].id === id) candidates[i].black = on ? 1 : 0;
    }
}

function lookUp() {
    var r = window.external.checkCandidate(act.key, $('lookName').value);
    $('lookResult').innerHTML = r === '-1' ? '不在本活动中' : r === '0' ? '在黑名单中' : '找到：' + esc(JSON.parse(r).name);
}

// The candidate list for the draw loads in the background; getCandidateList answers False until it is there.
function loadCandidates() {
    var list = window.external.getCandidateList();
    candidates = null;
    if (list === false || list === 'False') {
        setTimeout(loadCandidates, 200);
    } else {
        candidates = JSON.parse(list);
    }
}

// The draw
function startDraw() {
    if (timer || !candidates) return;
    var pool = [];
    for (var i = 0; i < candidates.length; i++) {
        var p = candidates[i];
        if (!p.black && (act.repeat === 1 || !winners[p.id])) pool.push(p);
    }
    if (!pool.length) {
        $('drawName').innerHTML = '没有可抽的候选人';
        return;
    }
    $('drawPhoto').style.display = 'none';
    if (cfg.music) window.external.playMusic(cfg.music);
    timer = setInterval(function () {
        current = pool[Math.floor(Math.random() * pool.length)];
        $('drawName').innerHTML = esc(current.name);
    }, 50);
    current = pool[0];
    setStatus(3, '');
    refreshStatus();
}

function stopDraw() {
    if (!timer) return;
    clearInterval(timer);
    timer = null;
    winners[current.id] = true;
    $('drawName').innerHTML = esc(current.name);
    $('drawPhoto').src = current.photo;
    $('drawPhoto').style.display = '';
    window.external.stopMusic();
    setStatus(5, current.name);
    refreshStatus();
    if (window.external.getPartcandidates()) {
        window.external.refreshCandidateList();
        loadCandidates();
    }
}

// Import progress
function openProgress() {
    var box = document.createElement('div');
    box.id = 'progress';
    box.style.cssText = 'position:fixed;top:40%;left:30%;width:40%;padding:20px;background:#fff;border:1px solid #888;text-align:center';
    box.innerHTML = '正在导入…';
    imported = 0;
    document.body.appendChild(box);
}

function updateProgress(name) {
    imported++;
    $('progress').innerHTML = '正在导入（' + imported + '）：' + esc(name);
}

function closeProgress() {
    if ($('progress')) $('progress').parentNode.removeChild($('progress'));
    if ($('actwelcome')) {
        showPage(1);
        window.external.refreshCandidateList();
        loadCandidates();
    }
}

// Phone remote: the state goes out as PCresponse's fields; the phone sends 'start' or 'stop'.
function setStatus(code, msg) {
    drawStatus = code;
    statusMsg = msg;
}

function refreshStatus() {
    window.external.refreshStatus(JSON.stringify({ status: String(drawStatus), msg: statusMsg, newresponse: drawStatus === 5 }));
}

function mControl(msg) {
    msg = String(msg).replace(/^\s+|\s+$/g, '');
    if ($('actwelcome') && msg === 'start') startDraw();
    if ($('actwelcome') && msg === 'stop') stopDraw();
}
