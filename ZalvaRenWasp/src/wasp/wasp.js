/*
 * wasp.js - the browser side of ZalvaRen.Wasp, in its plainest working form.
 *
 * On load it posts NotifyEvent Start with the page's path and query. Each reply is a list of
 * ClientCommands {c, id, n, v} applied in order:
 *   create  id, n = client type          make a plain HTML element for the component
 *   set     id, n = property, v = value   apply the property
 *   call    id, n = method, v = [args]    run a method ("" id = the window itself)
 *   remove  id                            take the component away
 * Every user action is posted back as {winId, elmId, evtId (EventType), evtTimeStamp,
 * evtTimeZone, evtData, masked}, one event at a time, in the order they happened.
 * Layout is plain CSS flex boxes (wasp.css). Icon classes show as blank placeholders.
 */
(function () {
    'use strict';

    // EventType.vb: implicit values from zero.
    var EV = {
        Start: 0, Input: 1, Paste: 2, PropertyChange: 3, Click: 4, Move: 5, Resize: 6, Close_Requested: 7,
        Leave: 8, Before_Dropdown: 9, Tab_Selected: 10, Selection_Changed: 11, Double_Click: 12, Check: 13,
        Expand: 14, Collapse: 15, Activated: 16, Filter_Complete: 17, Maximized: 18, Restored: 19,
        Toggle_On: 20, Enter_Pressed: 21, Ok_Pressed: 22, Yes_Pressed: 23, No_Pressed: 24,
        Cancel_Pressed: 25, File_Selected: 26, File_Uploaded: 27, Enter: 28, Link_Click: 29,
        KeyUp_Delete: 30, KeyUp_Ctrl_C: 31, KeyUp_Ctrl_V: 32, KeyUp_Ctrl_X: 33, Closed: 34,
        Progress_Set: 35, Grid_Columns_Changed: 36, FocusEnter: 37, FocusLeave: 38, Uncheck: 39,
        Toggle_Off: 40
    };

    var comps = {};          // component id -> component record
    var winId = '';
    var queue = [];
    var busy = false;
    var debugOn = false;
    var rootEl = null;
    var maskEl = null, maskCount = 0;
    var zTop = 1000;
    var lastMouse = { x: 0, y: 0 };
    var openMenus = [];
    var dirty = [];

    // ---------------------------------------------------------------- helpers

    function mk(tag, cls, parent) {
        var e = document.createElement(tag);
        if (cls) e.className = cls;
        if (parent) parent.appendChild(e);
        return e;
    }
    function noop() { }
    function str(v) { return v === null || v === undefined ? '' : String(v); }
    function plain(html) {
        // Text of an HTML fragment; DOMParser documents run no scripts and load nothing.
        return new DOMParser().parseFromString(str(html), 'text/html').body.textContent || '';
    }
    function classes(text) { return str(text).split(/\s+/).filter(Boolean); }
    function setIcon(el, cls) {
        el.className = 'w-icon ' + str(cls);
        el.classList.toggle('w-hidden', !cls);
    }
    function swapClass(c, slot, text) {
        var old = c['cls_' + slot] || [];
        old.forEach(function (x) { c.el.classList.remove(x); });
        c['cls_' + slot] = classes(text);
        c['cls_' + slot].forEach(function (x) { c.el.classList.add(x); });
    }
    function applyStyle(c, text) {
        (c.styleNames || []).forEach(function (n) { c.el.style.removeProperty(n); });
        c.styleNames = [];
        str(text).split(';').forEach(function (d) {
            var i = d.indexOf(':');
            if (i < 1) return;
            var n = d.substr(0, i).trim().toLowerCase(), v = d.substr(i + 1).trim(), prio = '';
            if (/!important$/i.test(v)) { prio = 'important'; v = v.replace(/!important$/i, '').trim(); }
            c.el.style.setProperty(n, v, prio);
            c.styleNames.push(n);
        });
    }
    function markDirty(c) { if (dirty.indexOf(c) < 0) dirty.push(c); }
    function flush() {
        var list = dirty;
        dirty = [];
        list.forEach(function (c) { if (comps[c.id] && c.render) c.render(c); });
    }
    function tz() {
        try { return Intl.DateTimeFormat().resolvedOptions().timeZone || ''; } catch (e) { return ''; }
    }

    // ---------------------------------------------------------------- events to the server

    function eventBody(e) {
        return JSON.stringify({
            winId: winId, elmId: e.id, evtId: e.evt, evtTimeStamp: '/Date(' + Date.now() + ')/',
            evtTimeZone: tz(), evtData: e.data, masked: e.mask ? 'true' : ''
        }).replace('"/Date(', '"\\/Date(').replace(')/"', ')\\/"');
    }

    function send(elmId, evt, data, maskText) {
        queue.push({ id: elmId, evt: evt, data: str(data), mask: str(maskText) });
        pump();
    }

    function pump() {
        if (busy || !queue.length) return;
        busy = true;
        var e = queue.shift();
        if (e.mask) mask(true, e.mask);
        fetch('/NotifyEvent', {
            method: 'POST', credentials: 'same-origin',
            headers: { 'Content-Type': 'application/json; charset=utf-8' }, body: eventBody(e)
        }).then(function (r) {
            if (!r.ok) return r.text().then(function (t) { throw new Error('Server error ' + r.status + ': ' + t); });
            return r.json();
        }).then(function (j) {
            apply((j && j.NotifyEventResult) || []);
        }).catch(function (err) {
            dialog('Error', String((err && err.message) || err), [['OK']]);
        }).then(function () {
            if (e.mask) mask(false);
            busy = false;
            pump();
        });
    }

    function mask(on, text) {
        if (!maskEl) {
            maskEl = mk('div', 'w-mask w-hidden', document.body);
            maskEl.appendChild(mk('div', 'w-mask-msg'));
        }
        maskCount += on ? 1 : -1;
        if (maskCount < 0) maskCount = 0;
        if (on) maskEl.firstChild.textContent = text || '';
        maskEl.style.zIndex = 200000;
        maskEl.classList.toggle('w-hidden', maskCount === 0);
    }

    // ---------------------------------------------------------------- commands from the server

    function apply(cmds) {
        for (var i = 0; i < cmds.length; i++) {
            var k = cmds[i];
            if (debugOn) console.log('wasp', k.c, k.id, k.n, k.v);
            try { run(k); } catch (ex) { console.error('wasp: command failed', k, ex); }
        }
        flush();
    }

    function run(k) {
        var v = k.v ? JSON.parse(k.v) : null;
        if (k.c === 'create') return create(k.id, k.n);
        if (k.c === 'remove') return destroy(k.id);
        if (k.c === 'call' && !k.id) {
            var w = WIN[k.n];
            if (w) w.apply(null, v || []); else console.warn('wasp: unknown window call', k.n);
            return;
        }
        var c = comps[k.id];
        if (!c) return;
        if (k.c === 'set') {
            c.p[k.n] = v;
            var f = lookup(c.t, 'set', k.n);
            if (f) f(c, v);
        } else if (k.c === 'call') {
            var g = lookup(c.t, 'call', k.n);
            if (g) g.apply(null, [c].concat(v || [])); else console.warn('wasp: unknown call', c.type, k.n);
        }
    }

    // ---------------------------------------------------------------- component types

    var T = {};
    function def(name, base, make, set, call) {
        T[name] = { base: base ? T[base] : null, make: make, set: set || {}, call: call || {} };
    }
    function lookup(t, kind, n) {
        for (; t; t = t.base) if (Object.prototype.hasOwnProperty.call(t[kind], n)) return t[kind][n];
        return null;
    }

    function create(id, type) {
        if (comps[id]) destroy(id);
        var t = T[type] || T.Control;
        var c = { id: id, type: type, t: t, p: {}, parent: null };
        comps[id] = c;
        t.make(c);
        c.el.setAttribute('data-wid', id);
        c.el.classList.add('w-' + type);
        c.el.addEventListener('focusin', function (e) {
            if (c.focusEvents && !(e.relatedTarget && c.el.contains(e.relatedTarget))) send(c.id, EV.FocusEnter, '');
        });
        c.el.addEventListener('focusout', function (e) {
            if (c.focusEvents && !(e.relatedTarget && c.el.contains(e.relatedTarget))) send(c.id, EV.FocusLeave, '');
        });
    }

    function destroy(id) {
        var c = comps[id];
        if (!c) return;
        var p = comps[c.parent];
        if (p) unplace(p, c);
        if (c.open) closeMenu(c);
        if (c.el) c.el.remove();
        if (c.overlay) c.overlay.remove();
        delete comps[id];
    }

    // Children of containers: p.kids holds the ids in order, each element sits in the region
    // its dock names (top/bottom/left/right) or in the body.
    function place(p, k) {
        if (p.placeKid) return p.placeKid(p, k);
        var r = (k.dock && p.regions && p.regions[k.dock]) || p.body;
        var i = p.kids.indexOf(k.id), next = null;
        for (var j = i + 1; j < p.kids.length && !next; j++) {
            var s = comps[p.kids[j]];
            if (s && s.el.parentNode === r) next = s.el;
        }
        var old = k.el.parentNode;
        r.insertBefore(k.el, next);
        if (old && old !== r && old.classList && old.classList.contains('w-dock')) SIZES.forEach(function (n) { old.style[n] = ''; });
        if (k.sizes) sizes(k);
    }
    function unplace(p, k) {
        var i = p.kids ? p.kids.indexOf(k.id) : -1;
        if (i >= 0) p.kids.splice(i, 1);
        if (p.unplaceKid) p.unplaceKid(p, k);
        k.parent = null;
        var r = k.el && k.el.parentNode;
        if (r && r.classList && r.classList.contains('w-dock')) SIZES.forEach(function (n) { r.style[n] = ''; });
        if (k.el) k.el.remove();
    }
    function addKid(p, kidId, index) {
        var k = comps[kidId];
        if (!k) return;
        var old = comps[k.parent];
        if (old) unplace(old, k);
        if (k.el.parentNode === rootEl) k.el.remove();
        if (typeof index !== 'number' || index < 0 || index > p.kids.length) index = p.kids.length;
        p.kids.splice(index, 0, kidId);
        k.parent = p.id;
        place(p, k);
        if (p.afterAdd) p.afterAdd(p, k);
    }
    function detachKid(p, kidId) {
        var k = comps[kidId];
        if (k && k.parent === p.id) unplace(p, k);
    }

    // ---- Control: the properties of every WebControl

    function css(name) { return function (c, v) { c.el.style[name] = str(v); }; }

    // Sizes. A docked region wraps its control, so a percentage across the dock (a left panel's
    // width "30%" or max width "50%") goes on the region, where it is a share of the container.
    var SIZES = ['width', 'minWidth', 'maxWidth', 'height', 'minHeight', 'maxHeight'];
    function size(name) {
        return function (c, v) {
            c.sizes = c.sizes || {};
            c.sizes[name] = str(v);
            sizes(c);
        };
    }
    function sizes(c) {
        var s = c.sizes || {}, r = c.el.parentNode, side = '';
        if (r && r.classList && r.classList.contains('w-dock')) {
            side = r.classList.contains('w-dock-left') || r.classList.contains('w-dock-right') ? 'idth' : 'eight';
        }
        SIZES.forEach(function (n) {
            var v = s[n] || '', onRegion = side && /%$/.test(v) && n.slice(-side.length) === side;
            if (side && n.slice(-side.length) === side) r.style[n] = onRegion ? v : '';
            c.el.style[n] = onRegion ? (n === 'width' || n === 'height' ? '100%' : '') : v;
        });
    }

    def('Control', null, function (c) { c.el = mk('div', 'w-ctl'); }, {
        visible: function (c, v) {
            c.el.classList.toggle('w-hidden', v === false);
            if (c.tab) c.tab.classList.toggle('w-hidden', v === false);
            if (c.overlay) c.overlay.classList.toggle('w-hidden', v === false);
        },
        enabled: function (c, v) {
            c.el.classList.toggle('w-disabled', v === false);
            if (c.input) c.input.disabled = v === false;
        },
        width: size('width'), height: size('height'), minWidth: size('minWidth'), maxWidth: size('maxWidth'),
        minHeight: size('minHeight'), maxHeight: size('maxHeight'), margin: css('margin'),
        padding: function (c, v) { (c.body || c.el).style.padding = str(v); },
        flex: function (c, v) {
            c.el.style.flex = v > 0 ? v + ' 1 0px' : '';
            c.el.classList.toggle('w-flex', v > 0);
        },
        dock: function (c, v) {
            c.dock = v && v !== 'none' ? v : '';
            var p = comps[c.parent];
            if (p) place(p, c);
        },
        align: function (c, v) {
            c.el.style.alignSelf = { begin: 'flex-start', end: 'flex-end', center: 'center', stretch: 'stretch' }[v] || '';
        },
        ui: function (c, v) { swapClass(c, 'ui', v ? 'ui-' + v : ''); },
        userClass: function (c, v) { swapClass(c, 'uc', v); },
        toolTipText: function (c, v) { c.el.title = str(v); },
        border: function (c, v) { c.el.classList.toggle('w-border', !!v); },
        backColour: function (c, v) { (c.body || c.el).style.backgroundColor = str(v); },
        scrollable: function (c, v) { (c.scroller || c.body || c.el).style.overflow = v ? 'auto' : ''; },
        location: function (c, v) {
            if (!v) return;
            c.el.style.position = 'absolute';
            c.el.style.left = v.x + 'px';
            c.el.style.top = v.y + 'px';
        },
        name: function (c, v) { c.el.setAttribute('data-name', str(v)); },
        focusEventsEnabled: function (c, v) { c.focusEvents = !!v; },
        style: applyStyle
    }, {
        focus: function (c) { (c.input || c.el).focus(); },
        addClass: function (c, v) { classes(v).forEach(function (x) { c.el.classList.add(x); }); },
        removeClass: function (c, v) { classes(v).forEach(function (x) { c.el.classList.remove(x); }); },
        add: function (c, id, i) { if (c.kids) addKid(c, id, i); },
        detach: function (c, id) { if (c.kids) detachKid(c, id); }
    });

    // ---- containers: Container, Panel, Form, Toolbar, TabPanel, TabStrip

    function container(c, withHeader) {
        c.el = mk('div', 'w-cont');
        if (withHeader) {
            c.hdr = mk('div', 'w-header w-hidden', c.el);
            c.hIcon = mk('span', 'w-icon w-hidden', c.hdr);
            c.hTitle = mk('span', 'w-title', c.hdr);
            c.tools = mk('span', 'w-tools', c.hdr);
            c.el.addEventListener('click', function () { if (c.p.clickEventEnabled) send(c.id, EV.Click, ''); });
        }
        c.dtop = mk('div', 'w-dock w-dock-top', c.el);
        c.mid = mk('div', 'w-mid', c.el);
        c.dleft = mk('div', 'w-dock w-dock-left', c.mid);
        c.body = mk('div', 'w-body', c.mid);
        c.dright = mk('div', 'w-dock w-dock-right', c.mid);
        c.dbottom = mk('div', 'w-dock w-dock-bottom', c.el);
        c.regions = { top: c.dtop, bottom: c.dbottom, left: c.dleft, right: c.dright };
        c.kids = [];
        setLayout(c, 'auto');
    }
    function setLayout(c, v) {
        if (c.layoutCls) c.body.classList.remove(c.layoutCls);
        c.layoutCls = 'w-layout-' + (v || 'auto');
        c.body.classList.add(c.layoutCls);
    }
    var PACK = { start: 'flex-start', center: 'center', End: 'flex-end', end: 'flex-end', space_between: 'space-between', space_around: 'space-around' };

    def('Container', 'Control', function (c) { container(c, false); }, {
        layout: setLayout,
        pack: function (c, v) { c.body.style.justifyContent = PACK[v] || ''; },
        html: function (c, v) {
            if (!c.htmlEl) {
                c.htmlEl = mk('div', 'w-html');
                c.body.insertBefore(c.htmlEl, c.body.firstChild);
            }
            c.htmlEl.innerHTML = str(v);
            c.htmlEl.classList.toggle('w-hidden', !v);
        }
    }, {
        addBodyClass: function (c, v) { classes(v).forEach(function (x) { c.body.classList.add(x); }); },
        removeBodyClass: function (c, v) { classes(v).forEach(function (x) { c.body.classList.remove(x); }); }
    });

    // Header of panels and forms: shown with a title or a tool; a panel that is a tab page
    // shows its title and close tool on its tab instead.
    function header(c) {
        if (!c.hdr) return;
        var p = c.p, tools = c.tools;
        tools.innerHTML = '';
        var collapsible = p.collapsible && p.collapsible !== 'none';
        if (collapsible) {
            var t = mk('span', 'w-tool', tools);
            t.textContent = c.collapsed ? '\u25B8' : '\u25BE';
            t.title = c.collapsed ? 'Expand' : 'Collapse';
            t.onclick = function (e) {
                e.stopPropagation();
                setCollapsed(c, !c.collapsed);
                send(c.id, c.collapsed ? EV.Collapse : EV.Expand, '');
            };
        }
        if (p.maximizable) {
            var m = mk('span', 'w-tool', tools);
            m.textContent = '\u25A1';
            m.title = 'Maximise';
            m.onclick = function (e) { e.stopPropagation(); c.el.classList.toggle('w-max'); };
        }
        if (p.closable && !c.inTab) {
            var x = mk('span', 'w-tool', tools);
            x.textContent = '\u2715';
            x.title = 'Close';
            x.onclick = function (e) { e.stopPropagation(); send(c.id, EV.Close_Requested, ''); };
        }
        var show = !c.inTab && p.displayTitle !== false && !!(p.titleHtml || tools.firstChild);
        c.hdr.classList.toggle('w-hidden', !show);
    }
    function setCollapsed(c, on) {
        c.collapsed = on;
        c.el.classList.toggle('w-collapsed', on);
        var dir = c.p.collapsible;
        c.el.classList.toggle('w-collapsed-side', on && (dir === 'left' || dir === 'right'));
        header(c);
    }
    function tabCaption(k) {
        if (!k.tab) return;
        k.tabCap.innerHTML = str(k.p.titleHtml);
        setIcon(k.tabIcon, k.p.iconCls);
        k.tabClose.classList.toggle('w-hidden', !k.p.closable);
        k.tab.title = str(k.p.tabTooltip);
        if (k.tabUiCls) k.tab.classList.remove(k.tabUiCls);
        k.tabUiCls = k.p.tabUi ? 'ui-' + k.p.tabUi : '';
        if (k.tabUiCls) k.tab.classList.add(k.tabUiCls);
    }

    var panelSet = {
        titleHtml: function (c) { c.hTitle.innerHTML = str(c.p.titleHtml); header(c); tabCaption(c); },
        displayTitle: header,
        iconCls: function (c, v) { setIcon(c.hIcon, v); tabCaption(c); },
        closable: function (c) { header(c); tabCaption(c); },
        collapsible: header,
        collapsed: function (c, v) { setCollapsed(c, !!v); },
        tabTooltip: tabCaption,
        tabUi: tabCaption,
        resizableEdges: noop,
        clickEventEnabled: noop
    };
    def('Panel', 'Container', function (c) { container(c, true); c.el.classList.add('w-panel'); }, panelSet);

    // ---- Form: a floating dialog (modal ones over an overlay)

    function front(c) {
        zTop += 2;
        var z = zTop + (c.p.topMost ? 50000 : 0);
        if (c.overlay) c.overlay.style.zIndex = z - 1;
        c.el.style.zIndex = z;
    }
    def('Form', 'Panel', function (c) {
        container(c, true);
        c.el.classList.add('w-panel', 'w-form', 'w-hidden');
        c.el.addEventListener('mousedown', function () {
            if (parseInt(c.el.style.zIndex || '0', 10) < zTop) { front(c); send(c.id, EV.Activated, ''); }
        });
        // Drag by the header.
        c.hdr.addEventListener('mousedown', function (e) {
            if (e.target.closest('.w-tool') || c.el.classList.contains('w-max')) return;
            var r = c.el.getBoundingClientRect(), dx = e.clientX - r.left, dy = e.clientY - r.top;
            function mv(ev) {
                c.el.style.left = Math.max(0, ev.clientX - dx) + 'px';
                c.el.style.top = Math.max(0, ev.clientY - dy) + 'px';
            }
            function up() { document.removeEventListener('mousemove', mv); document.removeEventListener('mouseup', up); }
            document.addEventListener('mousemove', mv);
            document.addEventListener('mouseup', up);
            e.preventDefault();
        });
    }, {
        modal: function (c, v) {
            if (v && !c.overlay && c.shown) { c.overlay = mk('div', 'w-overlay'); document.body.insertBefore(c.overlay, c.el); front(c); }
            if (!v && c.overlay) { c.overlay.remove(); c.overlay = null; }
        },
        maximizable: header,
        topMost: function (c) { if (c.shown) front(c); }
    }, {
        show: function (c) {
            if (c.parent === null && c.el.parentNode !== document.body) {
                if (c.p.modal) { c.overlay = c.overlay || mk('div', 'w-overlay'); document.body.appendChild(c.overlay); }
                document.body.appendChild(c.el);
            }
            c.shown = true;
            c.el.classList.remove('w-hidden');
            if (c.overlay) c.overlay.classList.remove('w-hidden');
            header(c);
            front(c);
            if (!c.placed) {
                c.placed = true;
                var r = c.el.getBoundingClientRect();
                c.el.style.left = Math.max(0, (window.innerWidth - r.width) / 2) + 'px';
                c.el.style.top = Math.max(0, (window.innerHeight - r.height) / 3) + 'px';
            }
            send(c.id, EV.Activated, '');
        }
    });

    // ---- Toolbar (auto layout is a row), ToolbarSeparator, ToolbarFiller

    def('Toolbar', 'Container', function (c) {
        container(c, false);
        c.el.classList.add('w-toolbar');
        setLayout(c, 'hbox');
    }, {
        layout: function (c, v) { setLayout(c, !v || v === 'auto' ? 'hbox' : v); },
        title: function (c, v) {
            if (!c.titleEl) { c.titleEl = mk('span', 'w-tb-title'); c.body.insertBefore(c.titleEl, c.body.firstChild); }
            c.titleEl.innerHTML = str(v);
            c.titleEl.classList.toggle('w-hidden', !v);
        }
    });
    def('ToolbarSeparator', 'Control', function (c) { c.el = mk('span', 'w-tb-sep'); });
    def('ToolbarFiller', 'Control', function (c) { c.el = mk('span', 'w-tb-fill'); });

    // ---- TabPanel: pages in the body (one shown), a tab per page in the tab bar

    function selectTab(c, id) {
        c.sel = id;
        c.kids.forEach(function (kid) {
            var k = comps[kid];
            if (!k) return;
            k.el.classList.toggle('w-card-off', kid !== id);
            if (k.tab) k.tab.classList.toggle('w-tab-on', kid === id);
        });
    }
    def('TabPanel', 'Panel', function (c) {
        container(c, true);
        c.el.classList.add('w-panel', 'w-tabpanel');
        c.tabbar = mk('div', 'w-tabbar');
        c.el.insertBefore(c.tabbar, c.dtop);
        setLayout(c, 'card');
        c.placeKid = function (p, k) {
            var i = p.kids.indexOf(k.id), nextEl = null, nextTab = null;
            for (var j = i + 1; j < p.kids.length && !nextEl; j++) {
                var s = comps[p.kids[j]];
                if (s && s.el.parentNode === p.body) { nextEl = s.el; nextTab = s.tab || null; }
            }
            p.body.insertBefore(k.el, nextEl);
            if (!k.tab) {
                k.tab = mk('span', 'w-tab');
                k.tabIcon = mk('span', 'w-icon w-hidden', k.tab);
                k.tabCap = mk('span', 'w-tab-cap', k.tab);
                k.tabClose = mk('span', 'w-tab-close w-hidden', k.tab);
                k.tabClose.textContent = '\u2715';
                k.tabClose.onclick = function (e) { e.stopPropagation(); send(k.id, EV.Close_Requested, ''); };
                k.tab.onclick = function () {
                    var tp = comps[k.parent];
                    if (!tp || tp.sel === k.id) return;
                    selectTab(tp, k.id);
                    send(tp.id, EV.Tab_Selected, k.id);
                };
            }
            p.tabbar.insertBefore(k.tab, nextTab && nextTab.parentNode === p.tabbar ? nextTab : null);
            k.tab.classList.toggle('w-hidden', k.p.visible === false);
            k.inTab = true;
            tabCaption(k);
            header(k);
            selectTab(p, p.sel);
        };
        c.unplaceKid = function (p, k) {
            if (k.tab) k.tab.remove();
            k.tab = null;
            k.inTab = false;
            k.el.classList.remove('w-card-off');
            header(k);
        };
    }, {
        layout: function (c) { setLayout(c, 'card'); },
        selectedTab: selectTab
    });

    // ---- TabStrip with TabItems

    def('TabStrip', 'Container', function (c) {
        container(c, false);
        c.el.classList.add('w-tabstrip');
        setLayout(c, 'hbox');
        c.afterAdd = function (p, k) { k.el.classList.toggle('w-tab-on', k.id === p.sel); };
    }, {
        layout: function (c, v) { setLayout(c, !v || v === 'auto' ? 'hbox' : v); },
        selectedTab: function (c, v) {
            c.sel = v;
            c.kids.forEach(function (id) { var k = comps[id]; if (k) k.el.classList.toggle('w-tab-on', id === v); });
        }
    });
    def('TabItem', 'Control', function (c) {
        c.el = mk('span', 'w-tab');
        c.el.onclick = function () {
            var p = comps[c.parent];
            if (!p) return;
            T.TabStrip.set.selectedTab(p, c.id);
            send(p.id, EV.Tab_Selected, c.id);
        };
    }, { text: function (c, v) { c.el.textContent = str(v); } });

    // ---- Buttons

    function dropDown(c, anchorEl) {
        var m = comps[c.p.menu];
        if (m && m.open) { closeMenus(); return; }
        if (m) m.anchor = { el: anchorEl };
        send(c.id, EV.Before_Dropdown, '');
    }
    function buttonParts(c, b) {
        c.icon = mk('span', 'w-icon w-hidden', b);
        c.img = mk('img', 'w-iconimg w-hidden', b);
        c.txt = mk('span', 'w-btn-text', b);
    }
    var buttonSet = {
        text: function (c, v) { c.txt.textContent = str(v); },
        iconCls: function (c, v) { setIcon(c.icon, v); },
        iconUrl: function (c, v) { c.img.src = str(v); c.img.classList.toggle('w-hidden', !v); },
        menu: function (c, v) { if (c.arrow) c.arrow.classList.toggle('w-hidden', !v); },
        maskMessage: noop
    };
    def('Button', 'Control', function (c) {
        c.el = c.input = mk('button', 'w-btn');
        c.el.type = 'button';
        buttonParts(c, c.el);
        c.arrow = mk('span', 'w-arrow w-hidden', c.el);
        c.arrow.textContent = '\u25BE';
        c.el.addEventListener('click', function () {
            if (c.p.menu) dropDown(c, c.el); else send(c.id, EV.Click, '', c.p.maskMessage);
        });
    }, buttonSet);
    def('SplitButton', 'Button', function (c) {
        c.el = mk('span', 'w-split');
        c.input = mk('button', 'w-btn w-split-main', c.el);
        c.input.type = 'button';
        buttonParts(c, c.input);
        var a = mk('button', 'w-btn w-split-arrow', c.el);
        a.type = 'button';
        a.textContent = '\u25BE';
        c.input.addEventListener('click', function () { send(c.id, EV.Click, '', c.p.maskMessage); });
        a.addEventListener('click', function () { dropDown(c, c.el); });
    }, { menu: noop });

    // ---- Form fields (WebFormControl): label + input; Enter on focus, Leave on blur

    function field(c, inputEl) {
        c.el = mk('div', 'w-field');
        c.lab = mk('label', 'w-flabel w-hidden', c.el);
        c.input = inputEl;
        c.el.appendChild(inputEl);
        c.el.addEventListener('focusin', function (e) {
            if (!(e.relatedTarget && c.el.contains(e.relatedTarget))) send(c.id, EV.Enter, '');
        });
        c.el.addEventListener('focusout', function (e) {
            if (e.relatedTarget && c.el.contains(e.relatedTarget)) return;
            if (c.leave) c.leave(); else send(c.id, EV.Leave, '');
        });
    }
    def('Field', 'Control', function (c) { field(c, mk('input', 'w-input')); }, {
        readOnly: function (c, v) { if ('readOnly' in c.input) c.input.readOnly = !!v; c.el.classList.toggle('w-readonly', !!v); },
        label: function (c, v) { c.lab.textContent = str(v); c.lab.classList.toggle('w-hidden', !v); },
        labelWidth: function (c, v) { c.lab.style.width = str(v); c.lab.style.flex = v ? 'none' : ''; },
        fieldStyle: function (c, v) {
            (c.fieldNames || []).forEach(function (n) { c.input.style.removeProperty(n); });
            c.fieldNames = [];
            str(v).split(';').forEach(function (d) {
                var i = d.indexOf(':');
                if (i < 1) return;
                var n = d.substr(0, i).trim();
                c.input.style.setProperty(n, d.substr(i + 1).trim());
                c.fieldNames.push(n);
            });
        },
        cue: function (c, v) { c.input.placeholder = str(v); },
        maxLength: function (c, v) { if (v > 0) c.input.maxLength = v; else c.input.removeAttribute('maxlength'); }
    });

    // Text boxes report the caret (Selection_Changed) before Input / Leave when it moved.
    function selSync(c) {
        var s, l;
        try { s = c.input.selectionStart; l = c.input.selectionEnd - s; } catch (e) { return; }
        if (typeof s !== 'number' || (s === c.selS && l === c.selL)) return;
        c.selS = s;
        c.selL = l;
        send(c.id, EV.Selection_Changed, JSON.stringify([s, l]));
    }
    function later(c, fn) { clearTimeout(c.timer); c.timer = setTimeout(fn, 300); }
    function textEvents(c, enterKey) {
        var i = c.input;
        i.addEventListener('input', function () {
            if (c.p.changeEventEnabled) later(c, function () { selSync(c); send(c.id, EV.Input, i.value); });
        });
        if (enterKey) i.addEventListener('keydown', function (e) {
            if (e.key !== 'Enter') return;
            clearTimeout(c.timer);
            selSync(c);
            send(c.id, EV.Enter_Pressed, i.value);
        });
        c.leave = function () { clearTimeout(c.timer); selSync(c); send(c.id, EV.Leave, i.value); };
    }
    var textSet = {
        text: function (c, v) { c.input.value = str(v); },
        changeEventEnabled: noop,
        textAlign: function (c, v) { c.input.style.textAlign = str(v); }
    };
    var textCall = {
        setSelection: function (c, s, l) {
            try { c.input.setSelectionRange(s, s + l); } catch (e) { /* not a text input */ }
            c.selS = s;
            c.selL = l;
        }
    };
    def('Textbox', 'Field', function (c) {
        field(c, mk('input', 'w-input'));
        c.input.type = 'text';
        textEvents(c, true);
    }, Object.assign({
        inputType: function (c, v) {
            c.input.type = ['password', 'search', 'date', 'time', 'color'].indexOf(v) >= 0 ? v : 'text';
        }
    }, textSet), textCall);
    def('Textarea', 'Field', function (c) {
        field(c, mk('textarea', 'w-input w-textarea'));
        textEvents(c, false);
        c.input.addEventListener('input', function () { if (c.p.grow) grow(c); });
    }, Object.assign({
        grow: function (c, v) { if (v) grow(c); },
        spellCheck: function (c, v) { c.input.spellcheck = v !== false; }
    }, textSet, {
        text: function (c, v) { c.input.value = str(v); if (c.p.grow) grow(c); }
    }), textCall);
    function grow(c) {
        c.input.style.height = 'auto';
        c.input.style.height = c.input.scrollHeight + 2 + 'px';
    }

    // ---- ComboBox: a select for restricted or non-editable boxes, else an input with a list

    function comboMode(c) {
        var useSelect = c.p.restricted !== false || c.p.editable === false;
        c.sel.classList.toggle('w-hidden', !useSelect);
        c.inp.classList.toggle('w-hidden', useSelect);
        c.input = useSelect ? c.sel : c.inp;
    }
    function comboItems(c) {
        var items = c.p.items || [];
        c.sel.innerHTML = '';
        c.list.innerHTML = '';
        mk('option', null, c.sel).value = '';
        items.forEach(function (it) {
            var o = mk('option', null, c.sel);
            o.value = str(it.key);
            o.textContent = str(it.text);
            mk('option', null, c.list).value = str(it.text);
        });
        comboValue(c);
    }
    function comboValue(c) {
        var key = c.p.value, it = (c.p.items || []).filter(function (x) { return x.key === key; })[0];
        c.sel.value = it ? str(key) : '';
        if (it) c.inp.value = str(it.text);
    }
    def('ComboBox', 'Field', function (c) {
        field(c, mk('span', 'w-combo'));
        var box = c.input;
        c.sel = mk('select', 'w-input', box);
        c.inp = mk('input', 'w-input w-hidden', box);
        c.list = mk('datalist', null, box);
        c.list.id = 'wl_' + c.id;
        c.inp.setAttribute('list', c.list.id);
        comboMode(c);
        c.sel.addEventListener('change', function () {
            c.p.value = c.sel.value || null;
            send(c.id, EV.Selection_Changed, JSON.stringify(c.sel.value ? [c.sel.value] : []));
        });
        c.inp.addEventListener('change', function () {
            var it = (c.p.items || []).filter(function (x) { return x.text === c.inp.value; })[0];
            if (it) { c.p.value = it.key; send(c.id, EV.Selection_Changed, JSON.stringify([it.key])); }
            else send(c.id, EV.PropertyChange, c.inp.value);
        });
        c.leave = function () { send(c.id, EV.Leave, c.input === c.sel ? '' : c.inp.value); };
    }, {
        restricted: comboMode, editable: comboMode,
        items: comboItems,
        value: comboValue,
        text: function (c, v) {
            c.inp.value = str(v);
            var it = (c.p.items || []).filter(function (x) { return x.text === v; })[0];
            c.sel.value = it ? str(it.key) : '';
        },
        readOnly: function (c, v) { c.inp.readOnly = !!v; c.sel.disabled = !!v; }
    });

    // ---- Date / time boxes: ISO text, "" = empty

    function dateBox(type, fix) {
        return function (c) {
            field(c, mk('input', 'w-input'));
            c.input.type = type;
            if (type !== 'date') c.input.step = 1;
            c.input.addEventListener('change', function () { send(c.id, EV.PropertyChange, fix(c.input.value)); });
            c.leave = function () { send(c.id, EV.Leave, fix(c.input.value)); };
        };
    }
    function secs(v) { return /(^|T)\d\d:\d\d$/.test(v) ? v + ':00' : v; }
    var dateSet = { value: function (c, v) { c.input.value = str(v); } };
    def('Datebox', 'Field', dateBox('date', function (v) { return v; }), dateSet);
    def('Timebox', 'Field', dateBox('time', secs), dateSet);
    def('DateTimeBox', 'Field', dateBox('datetime-local', secs), dateSet);

    // ---- Check boxes, check-box sets, radio buttons

    def('CheckBox', 'Field', function (c) {
        var w = mk('label', 'w-check');
        c.box = mk('input', null, w);
        c.box.type = 'checkbox';
        c.txt = mk('span', null, w);
        field(c, w);
        c.input = c.box;
        c.box.addEventListener('change', function () {
            send(c.id, c.box.checked ? EV.Check : EV.Uncheck, c.box.checked ? 'true' : 'false');
        });
    }, {
        checked: function (c, v) { c.box.checked = !!v; },
        text: function (c, v) { c.txt.textContent = str(v); },
        readOnly: function (c, v) { c.box.disabled = !!v; },
        group: noop, key: noop
    });
    function setMake(c) {
        field(c, mk('div', 'w-set'));
        c.body = c.input;
        c.kids = [];
    }
    def('CheckBoxSet', 'Field', setMake);
    def('RadioButtonSet', 'Field', function (c) {
        setMake(c);
        c.afterAdd = function (p, k) { if (k.box) { k.box.name = 'wr_' + p.id; k.box.checked = k.p.key === p.p.value && p.p.value != null; } };
    }, {
        value: function (c, v) {
            c.kids.forEach(function (id) { var k = comps[id]; if (k && k.box) k.box.checked = v != null && k.p.key === v; });
        },
        readOnly: function (c, v) { c.el.classList.toggle('w-disabled', !!v); }
    });
    def('RadioButton', 'Control', function (c) {
        c.el = mk('label', 'w-check');
        c.box = c.input = mk('input', null, c.el);
        c.box.type = 'radio';
        c.txt = mk('span', null, c.el);
        c.box.addEventListener('change', function () {
            var p = comps[c.parent];
            if (c.box.checked && p) { p.p.value = c.p.key; send(p.id, EV.Selection_Changed, JSON.stringify([c.p.key])); }
        });
    }, {
        text: function (c, v) { c.txt.textContent = str(v); },
        group: noop, key: noop
    });

    // ---- Label, HtmlArea, ProgressBar, ErrorIndicator

    def('Label', 'Control', function (c) { c.el = mk('div', 'w-labelctl'); }, {
        html: function (c, v) { c.el.innerHTML = str(v); }
    });
    def('HtmlArea', 'Control', function (c) {
        c.el = mk('div', 'w-htmlarea');
        c.el.addEventListener('click', function (e) {
            var a = e.target.closest('a[data-link]');
            if (!a || !c.el.contains(a)) return;
            e.preventDefault();
            send(c.id, EV.Link_Click, a.getAttribute('data-link'), a.getAttribute('data-mask'));
        });
        c.el.addEventListener('contextmenu', function (e) { if (!c.p.allowBrowserContextMenu) e.preventDefault(); });
    }, {
        html: function (c, v) { c.el.innerHTML = str(v); },
        textSelectable: function (c, v) { c.el.classList.toggle('w-selectable', !!v); },
        allowBrowserContextMenu: noop
    }, {
        scrollTo: function (c, x, y) { c.el.scrollTo(x || 0, y || 0); }
    });
    def('ProgressBar', 'Control', function (c) {
        c.el = mk('div', 'w-progress');
        c.bar = mk('div', 'w-progress-bar', c.el);
        c.txt = mk('span', 'w-progress-text', c.el);
    }, {
        text: function (c, v) { c.txt.textContent = str(v); }
    }, {
        setProgress: function (c, v) {
            c.bar.style.width = Math.max(0, Math.min(1, Number(v) || 0)) * 100 + '%';
            // Answer once the new value has been painted.
            requestAnimationFrame(function () { setTimeout(function () { send(c.id, EV.Progress_Set, ''); }, 0); });
        }
    });
    def('ErrorIndicator', 'Control', function (c) {
        c.el = mk('span', 'w-error w-hidden');
        c.el.textContent = '!';
    }, {
        errorMessage: function (c, v) { c.el.title = str(v); c.el.classList.toggle('w-hidden', !v); },
        visible: function (c, v) { c.el.classList.toggle('w-hidden', v === false || !c.p.errorMessage); }
    });

    // ---- Menus: ContextMenu with MenuItem, CheckedMenuItem, MenuSeparator

    function ownerItem(m) {
        for (var id in comps) if (comps[id].p.subMenu === m.id) return comps[id];
        return null;
    }
    function closeMenu(m) {
        if (!m) return;
        if (m.openSub) closeMenu(comps[m.openSub]);
        m.openSub = null;
        m.open = false;
        m.el.classList.add('w-hidden');
        var i = openMenus.indexOf(m.id);
        if (i >= 0) openMenus.splice(i, 1);
    }
    function closeMenus() {
        openMenus.slice().forEach(function (id) { closeMenu(comps[id]); });
        openMenus = [];
    }
    function showMenu(m) {
        var item = ownerItem(m), parentMenu = item && comps[item.parent];
        if (parentMenu && parentMenu.open) {
            if (parentMenu.openSub && parentMenu.openSub !== m.id) closeMenu(comps[parentMenu.openSub]);
            parentMenu.openSub = m.id;
        } else {
            closeMenus();
        }
        var a = m.anchor, x = lastMouse.x, y = lastMouse.y;
        if (a && a.el && a.el.isConnected) {
            var r = a.el.getBoundingClientRect();
            if (a.side) { x = r.right; y = r.top; } else { x = r.left; y = r.bottom; }
        } else if (a && typeof a.x === 'number') { x = a.x; y = a.y; }
        m.anchor = null;
        document.body.appendChild(m.el);
        m.el.classList.remove('w-hidden');
        m.el.style.zIndex = 100000 + (++zTop);
        var w = m.el.offsetWidth, h = m.el.offsetHeight;
        m.el.style.left = Math.max(0, Math.min(x, window.innerWidth - w - 2)) + 'px';
        m.el.style.top = Math.max(0, Math.min(y, window.innerHeight - h - 2)) + 'px';
        m.open = true;
        if (openMenus.indexOf(m.id) < 0) openMenus.push(m.id);
    }
    function openSub(item) {
        var sub = comps[item.p.subMenu];
        if (!sub || sub.open) return;
        var pm = comps[item.parent];
        if (pm && pm.openSub && pm.openSub !== sub.id) closeMenu(comps[pm.openSub]);
        sub.anchor = { el: item.el, side: true };
        send(sub.id, EV.Before_Dropdown, '');
    }
    def('ContextMenu', 'Control', function (c) {
        c.el = c.body = mk('div', 'w-menu w-hidden');
        c.kids = [];
        document.body.appendChild(c.el);
    }, {
        dynamic: noop,
        scrollable: function (c, v) { c.el.style.overflowY = v ? 'auto' : ''; }
    }, {
        show: function (c) { showMenu(c); }
    });
    def('MenuItem', 'Control', function (c) {
        c.el = mk('div', 'w-mi');
        c.chk = mk('span', 'w-mi-check', c.el);
        c.icon = mk('span', 'w-icon w-hidden', c.el);
        c.img = mk('img', 'w-iconimg w-hidden', c.el);
        c.txt = mk('span', 'w-mi-text', c.el);
        c.arrow = mk('span', 'w-mi-arrow w-hidden', c.el);
        c.arrow.textContent = '\u25B8';
        c.el.addEventListener('mouseenter', function () {
            if (c.p.enabled === false) return;
            if (c.p.subMenu) { openSub(c); return; }
            var pm = comps[c.parent];
            if (pm && pm.openSub) closeMenu(comps[pm.openSub]);
        });
        c.el.addEventListener('click', function (e) {
            e.stopPropagation();
            if (c.p.enabled === false) return;
            if (c.p.subMenu) { openSub(c); return; }
            closeMenus();
            if (c.type === 'CheckedMenuItem') {
                c.p.checked = !c.p.checked;
                T.CheckedMenuItem.set.checked(c, c.p.checked);
                send(c.id, c.p.checked ? EV.Check : EV.Uncheck, c.p.checked ? 'true' : 'false');
            }
            send(c.id, EV.Click, '', c.p.maskMessage);
        });
    }, {
        text: function (c, v) { c.txt.textContent = str(v); },
        enabled: function (c, v) { c.el.classList.toggle('w-mi-off', v === false); },
        iconCls: function (c, v) { setIcon(c.icon, v); },
        iconUrl: function (c, v) { c.img.src = str(v); c.img.classList.toggle('w-hidden', !v); },
        bold: function (c, v) { c.txt.style.fontWeight = v ? 'bold' : ''; },
        subMenu: function (c, v) { c.arrow.classList.toggle('w-hidden', !v); },
        maskMessage: noop
    });
    def('CheckedMenuItem', 'MenuItem', T.MenuItem.make, {
        checked: function (c, v) { c.chk.textContent = v ? '\u2713' : ''; }
    });
    def('MenuSeparator', 'Control', function (c) { c.el = mk('div', 'w-msep'); });

    // ---- Grids: FilterGrid (store, multi-select; the application filters its rows) and
    //      SuperGrid (loaded rows, pinned columns). Rows {key, values, color}; cell values are HTML.

    function gridMake(c) {
        c.el = mk('div', 'w-grid');
        c.scroller = mk('div', 'w-grid-scroll', c.el);
        c.scroller.tabIndex = 0;
        c.table = mk('table', 'w-table', c.scroller);
        c.cols = [];
        c.rows = [];
        c.sel = [];
        c.pins = [];
        c.render = gridRender;
        var t = c.table;
        t.addEventListener('click', function (e) {
            var th = e.target.closest('th');
            if (th) {
                if (e.target.classList.contains('w-rsz')) return;
                var col = c.cols.filter(function (x) { return x.name === th.getAttribute('data-name'); })[0];
                if (!col || col.sortable === false) return;
                c.sortDir = c.sortCol === col.name && c.sortDir === 'ASC' ? 'DESC' : 'ASC';
                c.sortCol = col.name;
                c.userSort = true;
                gridRender(c);
                return;
            }
            var tr = e.target.closest('tr[data-key]');
            if (!tr) return;
            var key = tr.getAttribute('data-key'), sel = c.sel.slice();
            if (c.p.multiSelect && (e.ctrlKey || e.metaKey)) {
                var i = sel.indexOf(key);
                if (i >= 0) sel.splice(i, 1); else sel.push(key);
            } else if (c.p.multiSelect && e.shiftKey && c.anchorKey) {
                var keys = c.view.map(function (r) { return r.key; });
                var a = keys.indexOf(c.anchorKey), b = keys.indexOf(key);
                sel = a < 0 ? [key] : keys.slice(Math.min(a, b), Math.max(a, b) + 1);
            } else {
                sel = [key];
            }
            if (!e.shiftKey) c.anchorKey = key;
            gridSelect(c, sel);
        });
        t.addEventListener('dblclick', function (e) {
            var tr = e.target.closest('tr[data-key]');
            if (!tr) return;
            var key = tr.getAttribute('data-key');
            if (c.sel.indexOf(key) < 0) gridSelect(c, [key]);
            send(c.id, EV.Double_Click, key, c.p.dblClickMaskMessage);
        });
        t.addEventListener('contextmenu', function (e) {
            var tr = e.target.closest('tr[data-key]'), m = comps[c.p.contextMenu];
            if (!tr || !m) return;
            e.preventDefault();
            var key = tr.getAttribute('data-key');
            if (c.sel.indexOf(key) < 0) gridSelect(c, [key]);
            m.anchor = { x: e.clientX, y: e.clientY };
            send(m.id, EV.Before_Dropdown, key);
        });
        c.scroller.addEventListener('keydown', function (e) {
            var ctrl = e.ctrlKey || e.metaKey, k = e.key.toLowerCase();
            if (e.key === 'Delete') send(c.id, EV.KeyUp_Delete, '');
            else if (ctrl && k === 'c') send(c.id, EV.KeyUp_Ctrl_C, '');
            else if (ctrl && k === 'v') send(c.id, EV.KeyUp_Ctrl_V, '');
            else if (ctrl && k === 'x') send(c.id, EV.KeyUp_Ctrl_X, '');
            else if (e.key === 'ArrowDown' || e.key === 'ArrowUp') {
                var keys = c.view.map(function (r) { return r.key; });
                var i = keys.indexOf(c.sel[c.sel.length - 1]) + (e.key === 'ArrowDown' ? 1 : -1);
                if (i >= 0 && i < keys.length) { c.anchorKey = keys[i]; gridSelect(c, [keys[i]]); }
                e.preventDefault();
            } else if (e.key === 'Enter' && c.sel.length) send(c.id, EV.Double_Click, c.sel[0], c.p.dblClickMaskMessage);
        });
    }
    function gridSelect(c, sel) {
        var inView = c.view.map(function (r) { return r.key; });
        sel = inView.filter(function (k) { return sel.indexOf(k) >= 0; });
        var changed = sel.join('\u0001') !== c.sel.join('\u0001');
        c.sel = sel;
        Array.prototype.forEach.call(c.table.querySelectorAll('tr[data-key]'), function (tr) {
            tr.classList.toggle('w-sel', sel.indexOf(tr.getAttribute('data-key')) >= 0);
        });
        if (changed) send(c.id, EV.Selection_Changed, JSON.stringify(sel));
    }
    function gridCols(c) {
        var pinned = c.pins.map(function (n) { return c.cols.filter(function (x) { return x.name === n; })[0]; }).filter(Boolean);
        return pinned.concat(c.cols.filter(function (x) { return pinned.indexOf(x) < 0; }))
            .filter(function (x) { return !x.hidden; });
    }
    function cellText(r, col) { return plain(r.values[col.idx]).trim(); }
    // Date and DateTime columns carry ISO text (which sorts as it is); they show in the browser's locale.
    function cellHtml(col, v) {
        v = str(v);
        var m = (col.type === 'Date' || col.type === 'DateTime') && /^(\d{4})-(\d\d)-(\d\d)(T.*)?$/.exec(v);
        if (!m) return v;
        var d = m[4] ? new Date(v) : new Date(+m[1], +m[2] - 1, +m[3]);
        if (isNaN(d.getTime())) return v;
        return col.type === 'Date' || !m[4] ? d.toLocaleDateString() : d.toLocaleString(undefined, { dateStyle: 'short', timeStyle: 'short' });
    }
    // True when the element's height is fixed from outside: set in pixels, or grown or stretched in a flex box
    // whose own height is fixed, up to the page. A container sized by its content (a section of a scrolling
    // form, say) is not.
    function fixedHeight(e) {
        for (; e !== document.body; e = e.parentElement) {
            if (/px$/.test(e.style.height)) return true;
            if (/%$/.test(e.style.height)) continue;
            var p = getComputedStyle(e.parentElement), s = getComputedStyle(e), a = s.alignSelf === 'auto' ? p.alignItems : s.alignSelf;
            if (p.display !== 'flex' || (p.flexDirection === 'column' ? !(parseFloat(s.flexGrow) > 0) : a !== 'stretch' && a !== 'normal')) return false;
        }
        return true;
    }
    function gridRender(c) {
        // A flexed grid in a column of no fixed height takes the height of its rows, between its min and max
        // height, and scrolls past the max.
        var up = c.el.parentElement;
        if (c.el.classList.contains('w-flex') && document.body.contains(up) && getComputedStyle(up).flexDirection === 'column') {
            c.el.style.flexBasis = fixedHeight(up) ? '0px' : 'auto';
        }
        var vis = gridCols(c), rows = c.rows;
        var sc = c.userSort && c.cols.filter(function (x) { return x.name === c.sortCol; })[0];
        if (sc) {
            var num = sc.type === 'Integer' || sc.type === 'Float', dir = c.sortDir === 'DESC' ? -1 : 1;
            rows = rows.slice().sort(function (a, b) {
                var x = cellText(a, sc), y = cellText(b, sc);
                if (num) return dir * ((parseFloat(x) || 0) - (parseFloat(y) || 0));
                return dir * x.localeCompare(y, undefined, { numeric: true, sensitivity: 'base' });
            });
        }
        c.view = rows;
        var t = c.table;
        t.innerHTML = '';
        var hr = mk('tr', null, mk('thead', null, t));
        vis.forEach(function (col) {
            var th = mk('th', null, hr);
            th.setAttribute('data-name', col.name);
            mk('span', null, th).textContent = col.header || col.name;
            if (col.name === c.sortCol && c.sortCol) mk('span', 'w-sort', th).textContent = c.sortDir === 'DESC' ? ' \u25BC' : ' \u25B2';
            if (col.width > 0) th.style.width = th.style.minWidth = col.width + 'px';
            if (col.resizable !== false) gridResizer(c, col, mk('span', 'w-rsz', th));
        });
        var tb = mk('tbody', null, t);
        rows.forEach(function (r) {
            var tr = mk('tr', null, tb);
            tr.setAttribute('data-key', str(r.key));
            if (r.color) tr.style.color = r.color;
            if (c.sel.indexOf(str(r.key)) >= 0) tr.classList.add('w-sel');
            vis.forEach(function (col) { mk('td', null, tr).innerHTML = cellHtml(col, r.values[col.idx]); });
        });
        // Pinned columns stay at the left while the rest scrolls.
        var left = 0;
        vis.forEach(function (col, i) {
            if (c.pins.indexOf(col.name) < 0) return;
            var cells = t.querySelectorAll('tr > :nth-child(' + (i + 1) + ')'), w = hr.children[i].offsetWidth;
            Array.prototype.forEach.call(cells, function (cell) { cell.classList.add('w-pin'); cell.style.left = left + 'px'; });
            left += w;
        });
    }
    function gridResizer(c, col, handle) {
        handle.addEventListener('mousedown', function (e) {
            e.preventDefault();
            e.stopPropagation();
            var th = handle.parentNode, x0 = e.clientX, w0 = th.offsetWidth;
            function mv(ev) { th.style.width = th.style.minWidth = Math.max(20, w0 + ev.clientX - x0) + 'px'; }
            function up() {
                document.removeEventListener('mousemove', mv);
                document.removeEventListener('mouseup', up);
                col.width = th.offsetWidth;
                if (c.type === 'FilterGrid') send(c.id, EV.Grid_Columns_Changed, JSON.stringify(c.cols.map(function (x) {
                    return { name: x.name, width: x.width || 0, hidden: !!x.hidden };
                })));
            }
            document.addEventListener('mousemove', mv);
            document.addEventListener('mouseup', up);
        });
    }
    function columnsOf(list) { return (list || []).map(function (col, i) { return Object.assign({}, col, { idx: i }); }); }

    def('FilterGrid', 'Control', function (c) { gridMake(c); }, {
        multiSelect: noop, dblClickMaskMessage: noop, contextMenu: noop
    }, {
        setStore: function (c, store, cfg) {
            store = store || {};
            var cols = columnsOf(store.columns);
            if (cfg && cfg.length) {
                var ordered = [];
                cfg.forEach(function (e) {
                    var col = cols.filter(function (x) { return x.name === e.name; })[0];
                    if (!col || ordered.indexOf(col) >= 0) return;
                    if (e.width > 0) col.width = e.width;
                    col.hidden = !!e.hidden;
                    ordered.push(col);
                });
                cols = ordered.concat(cols.filter(function (x) { return ordered.indexOf(x) < 0; }));
            }
            c.cols = cols;
            c.rows = (store.rows || []).slice();
            c.sel = [];
            c.sortCol = str(store.sortColumn);
            c.sortDir = store.sortOrder || 'ASC';
            c.userSort = false;
            markDirty(c);
        },
        addRow: function (c, row, i) { c.rows.splice(typeof i === 'number' ? i : c.rows.length, 0, row); markDirty(c); },
        removeRow: function (c, key) {
            c.rows = c.rows.filter(function (r) { return r.key !== key; });
            c.sel = c.sel.filter(function (k) { return k !== key; });
            markDirty(c);
        },
        updateRow: function (c, key, row) {
            c.rows = c.rows.map(function (r) { return r.key === key ? row : r; });
            markDirty(c);
        },
        setRows: function (c, rows, sortCol, sortOrder) {
            c.rows = (rows || []).slice();
            c.sortCol = str(sortCol);
            c.sortDir = sortOrder || 'ASC';
            c.userSort = false;
            markDirty(c);
        },
        autosizeColumns: function (c) { c.cols.forEach(function (x) { x.width = 0; }); markDirty(c); }
    });

    function colCall(fn) {
        return function (c, name) {
            c.cols.forEach(function (x) { if (name === undefined || x.name === name) fn(c, x); });
            markDirty(c);
        };
    }
    def('SuperGrid', 'Control', function (c) { gridMake(c); }, {
        contextMenu: noop, dblClickMaskMessage: noop
    }, {
        load: function (c, cols, rows) {
            c.cols = columnsOf(cols);
            c.pins = c.cols.filter(function (x) { return x.pinned; }).map(function (x) { return x.name; });
            c.rows = (rows || []).slice();
            c.sel = [];
            c.userSort = false;
            markDirty(c);
        },
        showColumn: colCall(function (c, x) { x.hidden = false; }),
        hideColumn: colCall(function (c, x) { x.hidden = true; }),
        showAllColumns: colCall(function (c, x) { x.hidden = false; }),
        hideAllColumns: colCall(function (c, x) { x.hidden = true; }),
        pinColumn: colCall(function (c, x) { if (c.pins.indexOf(x.name) < 0) c.pins.push(x.name); }),
        unpinColumn: colCall(function (c, x) { c.pins = c.pins.filter(function (n) { return n !== x.name; }); }),
        autosizeColumns: colCall(function (c, x) { x.width = 0; })
    });

    // ---- Tree (FilterTree): nodes {id, key, text (HTML), leaf, expanded, iconCls, maskMessage,
    //      children}; the invisible root has id "".

    function treeNode(c, n, parentId) {
        var li = mk('li', 'w-node');
        var row = mk('div', 'w-node-row', li);
        var exp = mk('span', 'w-exp', row);
        var icon = mk('span', 'w-icon w-hidden', row);
        var txt = mk('span', 'w-node-text', row);
        var ul = mk('ul', 'w-node-kids', li);
        var rec = { id: n.id, key: n.key, leaf: !!n.leaf, li: li, row: row, exp: exp, icon: icon, txt: txt, ul: ul, parent: parentId, mask: n.maskMessage || '' };
        li.setAttribute('data-node', n.id);
        c.nodes[n.id] = rec;
        treeUpdate(rec, n);
        treeOpen(rec, !!n.expanded);
        (n.children || []).forEach(function (k) { ul.appendChild(treeNode(c, k, n.id).li); });
        return rec;
    }
    function treeUpdate(rec, n) {
        rec.txt.innerHTML = str(n.text);
        setIcon(rec.icon, n.iconCls);
        rec.mask = n.maskMessage || '';
    }
    function treeOpen(rec, on) {
        rec.open = on;
        rec.li.classList.toggle('w-node-open', on);
        rec.exp.textContent = rec.leaf ? '' : on ? '\u25BE' : '\u25B8';
    }
    function treeForget(c, rec) {
        Array.prototype.forEach.call(rec.li.querySelectorAll('li[data-node]'), function (li) { delete c.nodes[li.getAttribute('data-node')]; });
        delete c.nodes[rec.id];
        if (c.selId === rec.id) c.selId = null;
    }
    function treeToggle(c, rec) {
        if (rec.leaf) return;
        if (rec.open) { treeOpen(rec, false); send(c.id, EV.Collapse, rec.id); }
        else send(c.id, EV.Expand, rec.id, rec.mask);
    }
    function treeSelect(c, rec) {
        if (c.selId === rec.id) return;
        var old = c.nodes[c.selId];
        if (old) old.row.classList.remove('w-sel');
        c.selId = rec.id;
        rec.row.classList.add('w-sel');
        send(c.id, EV.Selection_Changed, JSON.stringify([rec.id]));
    }
    function ulOf(c, id) { return id ? (c.nodes[id] && c.nodes[id].ul) : c.rootUl; }
    def('FilterTree', 'Control', function (c) {
        c.el = mk('div', 'w-tree');
        c.rootUl = mk('ul', 'w-node-kids', c.el);
        c.nodes = {};
        function recOf(e) {
            var li = e.target.closest('li[data-node]');
            return li && c.el.contains(li) ? c.nodes[li.getAttribute('data-node')] : null;
        }
        c.el.addEventListener('click', function (e) {
            var rec = recOf(e);
            if (!rec || !e.target.closest('.w-node-row')) return;
            if (e.target.classList.contains('w-exp')) treeToggle(c, rec); else treeSelect(c, rec);
        });
        c.el.addEventListener('dblclick', function (e) {
            var rec = recOf(e);
            if (rec && e.target.closest('.w-node-row') && !e.target.classList.contains('w-exp')) treeToggle(c, rec);
        });
        c.el.addEventListener('contextmenu', function (e) {
            var rec = recOf(e), m = comps[c.p.nodeContextMenu];
            if (!rec || !m) return;
            e.preventDefault();
            treeSelect(c, rec);
            m.anchor = { x: e.clientX, y: e.clientY };
            send(m.id, EV.Before_Dropdown, rec.key);
        });
    }, {
        nodeContextMenu: noop, filterControl: noop
    }, {
        addNode: function (c, parentId, node, i) {
            var ul = ulOf(c, parentId);
            if (!ul || !node) return;
            var rec = treeNode(c, node, parentId);
            ul.insertBefore(rec.li, ul.children[i] || null);
            var p = c.nodes[parentId];
            if (p) treeOpen(p, p.open);
        },
        removeNode: function (c, id) {
            var rec = c.nodes[id];
            if (!rec) return;
            treeForget(c, rec);
            rec.li.remove();
        },
        removeChildren: function (c, id) {
            var ul = ulOf(c, id);
            if (!ul) return;
            Array.prototype.slice.call(ul.children).forEach(function (li) {
                var rec = c.nodes[li.getAttribute('data-node')];
                if (rec) treeForget(c, rec);
                li.remove();
            });
        },
        updateNode: function (c, id, n) { var rec = c.nodes[id]; if (rec) treeUpdate(rec, n || {}); },
        expandNode: function (c, id) { var rec = c.nodes[id]; if (rec) treeOpen(rec, true); },
        collapseNode: function (c, id) { var rec = c.nodes[id]; if (rec) treeOpen(rec, false); },
        orderChildren: function (c, parentId, ids) {
            var ul = ulOf(c, parentId);
            if (ul) (ids || []).forEach(function (id) { var rec = c.nodes[id]; if (rec) ul.appendChild(rec.li); });
        },
        filter: function (c, text, ids) {
            var show = ids ? {} : null;
            (ids || []).forEach(function (id) { show[id] = true; });
            c.el.classList.toggle('w-filtering', !!ids);
            Object.keys(c.nodes).forEach(function (id) { c.nodes[id].li.classList.toggle('w-hidden', !!show && !show[id]); });
        }
    });
    def('TreeFilter', 'Control', function (c) {
        c.el = c.input = mk('input', 'w-input w-treefilter');
        c.el.type = 'search';
        c.el.placeholder = 'Filter';
        c.el.addEventListener('input', function () { later(c, function () { send(c.id, EV.Input, c.el.value); }); });
        c.el.addEventListener('keydown', function (e) {
            if (e.key === 'Enter') { clearTimeout(c.timer); send(c.id, EV.Enter_Pressed, c.el.value); }
        });
    });

    // ---- Files: FilePickerButton and FilePasteBox hold the chosen files until the server
    //      asks for one (upload [fileName, serverName, url]); the browser POSTs its bytes and
    //      sends File_Uploaded.

    function fileInfo(f, serverName) {
        return { name: f.name, serverName: serverName || '', size: f.size, lastModified: f.lastModified || 0 };
    }
    function filesChosen(c, list) {
        var files = Array.prototype.slice.call(list || []);
        if (!files.length) return;
        c.files = c.files || {};
        files.forEach(function (f) { c.files[f.name] = f; });
        send(c.id, EV.File_Selected, JSON.stringify(files.map(function (f) { return fileInfo(f); })));
    }
    var fileCall = {
        upload: function (c, fileName, serverName, url) {
            var f = c.files && c.files[fileName];
            if (!f) { dialog('Upload', 'The file ' + fileName + ' is no longer available.', [['OK']]); return; }
            mask(true, 'Uploading ' + fileName + '...');
            fetch(url, { method: 'POST', credentials: 'same-origin', headers: { 'Content-Type': 'application/octet-stream' }, body: f })
                .then(function (r) {
                    if (!r.ok) return r.text().then(function (t) { throw new Error(t || ('HTTP ' + r.status)); });
                    send(c.id, EV.File_Uploaded, JSON.stringify(fileInfo(f, serverName)));
                })
                .catch(function (err) { dialog('Upload failed', fileName + ': ' + ((err && err.message) || err), [['OK']]); })
                .then(function () { mask(false); });
        }
    };
    def('FilePickerButton', 'Control', function (c) {
        c.el = c.input = mk('button', 'w-btn');
        c.el.type = 'button';
        buttonParts(c, c.el);
        c.picker = mk('input', 'w-hidden');
        c.picker.type = 'file';
        c.picker.addEventListener('change', function () { filesChosen(c, c.picker.files); c.picker.value = ''; });
        c.el.addEventListener('click', function () { c.picker.click(); });
    }, {
        text: buttonSet.text, iconCls: buttonSet.iconCls,
        multiSelect: function (c, v) { c.picker.multiple = !!v; }
    }, fileCall);
    def('FilePasteBox', 'Control', function (c) {
        c.el = mk('div', 'w-pastebox');
        c.el.contentEditable = 'true';
        c.el.addEventListener('paste', function (e) {
            e.preventDefault();
            filesChosen(c, e.clipboardData && e.clipboardData.files);
        });
        c.el.addEventListener('dragover', function (e) { e.preventDefault(); });
        c.el.addEventListener('drop', function (e) {
            e.preventDefault();
            filesChosen(c, e.dataTransfer && e.dataTransfer.files);
        });
        c.el.addEventListener('keydown', function (e) {
            var paste = ((e.ctrlKey || e.metaKey) && e.key.toLowerCase() === 'v') || (e.shiftKey && e.key === 'Insert');
            if (!paste && e.key !== 'Tab') e.preventDefault();
        });
        c.el.addEventListener('input', function () { c.el.innerHTML = ''; });
        c.el.addEventListener('contextmenu', function (e) { if (c.p.allowBrowserContextMenu === false) e.preventDefault(); });
    }, { allowBrowserContextMenu: noop }, fileCall);

    // ---- Chart: bars, lines or pies of {columns: [{name, header}], rows: [[label, values...]]}

    var PALETTE = ['#4e79a7', '#f28e2b', '#e15759', '#76b7b2', '#59a14f', '#edc948', '#b07aa1', '#ff9da7', '#9c755f', '#bab0ac'];
    var SVG = 'http://www.w3.org/2000/svg';
    function svg(tag, attrs, parent) {
        var e = document.createElementNS(SVG, tag);
        for (var a in attrs) e.setAttribute(a, attrs[a]);
        if (parent) parent.appendChild(e);
        return e;
    }
    function svgText(parent, x, y, text, anchor, size) {
        var t = svg('text', { x: x, y: y, 'text-anchor': anchor || 'start', 'font-size': size || 11 }, parent);
        t.textContent = text;
        return t;
    }
    function chartRender(c) {
        var d = c.p.data || { columns: [], rows: [] }, type = str(c.p.chartType);
        var W = 600, H = 360, rows = d.rows || [], cols = d.columns || [];
        c.el.innerHTML = '';
        var s = svg('svg', { viewBox: '0 0 ' + W + ' ' + H, width: '100%', height: '100%', preserveAspectRatio: 'xMidYMid meet' }, c.el);
        var labels = rows.map(function (r) { return str(r[0]); });
        var series = cols.slice(1).map(function (col, i) {
            return { name: col.header || col.name, values: rows.map(function (r) { return parseFloat(r[i + 1]) || 0; }) };
        });
        function hit(el, label) { el.style.cursor = 'pointer'; el.addEventListener('dblclick', function () { send(c.id, EV.Double_Click, label); }); }
        if (!rows.length || !series.length) { svgText(s, W / 2, H / 2, 'No data', 'middle', 14); return; }
        if (/^(Pie|Donut)/.test(type)) {
            var vals = series[0].values, total = vals.reduce(function (a, b) { return a + Math.max(0, b); }, 0) || 1;
            var cx = 180, cy = H / 2, r = 150, a0 = -Math.PI / 2;
            vals.forEach(function (v, i) {
                var a1 = a0 + 2 * Math.PI * Math.max(0, v) / total, col = PALETTE[i % PALETTE.length], seg;
                if (a1 - a0 >= 2 * Math.PI - 1e-9) seg = svg('circle', { cx: cx, cy: cy, r: r, fill: col }, s);
                else seg = svg('path', {
                    d: 'M' + cx + ',' + cy + 'L' + (cx + r * Math.cos(a0)) + ',' + (cy + r * Math.sin(a0)) +
                        'A' + r + ',' + r + ' 0 ' + (a1 - a0 > Math.PI ? 1 : 0) + ' 1 ' + (cx + r * Math.cos(a1)) + ',' + (cy + r * Math.sin(a1)) + 'Z',
                    fill: col, stroke: '#fff'
                }, s);
                svg('title', {}, seg).textContent = labels[i] + ': ' + v;
                hit(seg, labels[i]);
                svg('rect', { x: 360, y: 20 + i * 18, width: 12, height: 12, fill: col }, s);
                svgText(s, 378, 30 + i * 18, labels[i] + ' (' + v + ')');
                a0 = a1;
            });
            if (/^Donut/.test(type)) svg('circle', { cx: cx, cy: cy, r: r * 0.5, fill: '#fff' }, s);
            return;
        }
        // Bar types lay the categories down the left side and the values along the bottom.
        var across = /^Bar/.test(type);
        var L = across ? 110 : 50, B = 60, top = 20, right = 130, ph = H - B - top, pw = W - L - right;
        var max = Math.max.apply(null, series.map(function (x) { return Math.max.apply(null, x.values); }).concat([0])) || 1;
        svg('line', { x1: L, y1: top, x2: L, y2: top + ph, stroke: '#888' }, s);
        svg('line', { x1: L, y1: top + ph, x2: L + pw, y2: top + ph, stroke: '#888' }, s);
        svgText(s, across ? L + pw : L - 4, across ? top + ph + 14 : top + 4, String(max), across ? 'middle' : 'end');
        svgText(s, across ? L : L - 4, across ? top + ph + 14 : top + ph, '0', across ? 'middle' : 'end');
        var gw = (across ? ph : pw) / labels.length;
        labels.forEach(function (lab, i) {
            var short = lab.length > 14 ? lab.substr(0, 13) + '\u2026' : lab;
            var t = across ? svgText(s, L - 4, top + gw * (i + 0.5) + 4, short, 'end', 10)
                : svgText(s, L + gw * (i + 0.5), top + ph + 14, short, 'middle', 10);
            svg('title', {}, t).textContent = lab;
        });
        series.forEach(function (se, j) {
            var col = PALETTE[j % PALETTE.length];
            svg('rect', { x: W - right + 10, y: 20 + j * 18, width: 12, height: 12, fill: col }, s);
            svgText(s, W - right + 28, 30 + j * 18, se.name);
            if (/^Line/.test(type)) {
                var pts = se.values.map(function (v, i) { return (L + gw * (i + 0.5)) + ',' + (top + ph - ph * v / max); });
                svg('polyline', { points: pts.join(' '), fill: 'none', stroke: col, 'stroke-width': 2 }, s);
                se.values.forEach(function (v, i) {
                    var dot = svg('circle', { cx: L + gw * (i + 0.5), cy: top + ph - ph * v / max, r: 4, fill: col }, s);
                    svg('title', {}, dot).textContent = labels[i] + ': ' + v;
                    hit(dot, labels[i]);
                });
            } else {
                var bw = gw * 0.8 / series.length;
                se.values.forEach(function (v, i) {
                    var h = (across ? pw : ph) * Math.max(0, v) / max, at = gw * i + gw * 0.1 + bw * j;
                    var bar = across ? svg('rect', { x: L, y: top + at, width: h, height: Math.max(1, bw - 1), fill: col }, s)
                        : svg('rect', { x: L + at, y: top + ph - h, width: Math.max(1, bw - 1), height: h, fill: col }, s);
                    svg('title', {}, bar).textContent = labels[i] + ' - ' + se.name + ': ' + v;
                    hit(bar, labels[i]);
                });
            }
        });
    }
    def('Chart', 'Control', function (c) { c.el = mk('div', 'w-chart'); c.render = chartRender; }, {
        chartType: markDirty, data: markDirty
    });

    // ---- NetworkDiagram (client type DrawingSurface): boxes and lines, select, double click,
    //      context menu.

    function diagramSelect(c, ids) {
        var changed = ids.join('\u0001') !== c.sel.join('\u0001');
        c.sel = ids;
        Object.keys(c.boxes).forEach(function (id) { c.boxes[id].classList.toggle('w-sel', ids.indexOf(id) >= 0); });
        if (changed) send(c.id, EV.Selection_Changed, JSON.stringify(ids));
    }
    def('DrawingSurface', 'Control', function (c) {
        c.el = mk('div', 'w-diagram');
        c.sel = [];
        c.boxes = {};
    }, { multiSelect: noop, contextMenu: noop }, {
        draw: function (c, d) {
            d = d || {};
            c.d = d;
            c.el.innerHTML = '';
            c.boxes = {};
            var s = svg('svg', { width: d.width || 0, height: d.height || 0 }, c.el);
            var defs = svg('defs', {}, s), byId = {};
            (d.nodes || []).forEach(function (n) { byId[n.id] = n; });
            var bw = d.boxWidth || 180, bh = d.boxHeight || 28;
            (d.edges || []).forEach(function (e, i) {
                var a = byId[e.from], b = byId[e.to];
                if (!a || !b) return;
                var colour = e.colour || '#555', mid = 'w-arrow-' + c.id + '-' + i;
                var mkr = svg('marker', { id: mid, viewBox: '0 0 10 10', refX: 10, refY: 5, markerWidth: 7, markerHeight: 7, orient: 'auto' }, defs);
                svg('path', { d: 'M0,0L10,5L0,10z', fill: colour }, mkr);
                var x1 = a.x + bw, y1 = a.y + bh / 2, x2 = b.x, y2 = b.y + bh / 2, mx = (x1 + x2) / 2;
                svg('path', {
                    d: 'M' + x1 + ',' + y1 + 'C' + mx + ',' + y1 + ' ' + mx + ',' + y2 + ' ' + x2 + ',' + y2,
                    fill: 'none', stroke: colour, 'stroke-width': e.width || 1, 'marker-end': 'url(#' + mid + ')'
                }, s);
            });
            var sel = [];
            (d.nodes || []).forEach(function (n) {
                var g = svg('g', { 'class': 'w-dnode' + (n.highlight ? ' w-hl' : ''), transform: 'translate(' + n.x + ',' + n.y + ')' }, s);
                svg('rect', { width: bw, height: bh, rx: d.boxRadius || 0, ry: d.boxRadius || 0, fill: n.fill || '#fff' }, g);
                str(n.text).replace(/\r\n/g, '\n').split('\n').forEach(function (line, i) {
                    svgText(g, bw / 2, 6 + 12 + i * 16, line, 'middle', 12);
                });
                c.boxes[n.id] = g;
                if (n.selected) sel.push(n.id);
                g.addEventListener('click', function (e) {
                    var ids = c.sel.slice();
                    if (c.p.multiSelect && (e.ctrlKey || e.metaKey)) {
                        var i = ids.indexOf(n.id);
                        if (i >= 0) ids.splice(i, 1); else ids.push(n.id);
                    } else ids = [n.id];
                    diagramSelect(c, ids);
                });
                g.addEventListener('dblclick', function () { send(c.id, EV.Double_Click, n.id, n.dblClickMaskMessage); });
                g.addEventListener('contextmenu', function (e) {
                    var m = comps[c.p.contextMenu];
                    if (!m) return;
                    e.preventDefault();
                    if (c.sel.indexOf(n.id) < 0) diagramSelect(c, [n.id]);
                    m.anchor = { x: e.clientX, y: e.clientY };
                    send(m.id, EV.Before_Dropdown, n.id);
                });
            });
            c.sel = sel;
            sel.forEach(function (id) { c.boxes[id].classList.add('w-sel'); });
        },
        centreNode: function (c, id) {
            var n = c.d && (c.d.nodes || []).filter(function (x) { return x.id === id; })[0];
            if (!n) return;
            c.el.scrollLeft = n.x + (c.d.boxWidth || 0) / 2 - c.el.clientWidth / 2;
            c.el.scrollTop = n.y + (c.d.boxHeight || 0) / 2 - c.el.clientHeight / 2;
        },
        deselectAll: function (c) {
            c.sel = [];
            Object.keys(c.boxes).forEach(function (id) { c.boxes[id].classList.remove('w-sel'); });
        }
    });

    // ---------------------------------------------------------------- dialogs, notifications

    // A modal box; buttons [[caption, fn], ...]; the close tool runs the last button's fn.
    function dialog(title, message, buttons) {
        var ov = mk('div', 'w-overlay', document.body);
        var box = mk('div', 'w-cont w-panel w-form w-dialog', document.body);
        zTop += 2;
        ov.style.zIndex = 150000 + zTop - 1;
        box.style.zIndex = 150000 + zTop;
        var hdr = mk('div', 'w-header', box);
        mk('span', 'w-title', hdr).textContent = str(title);
        var x = mk('span', 'w-tool', mk('span', 'w-tools', hdr));
        x.textContent = '\u2715';
        mk('div', 'w-dialog-msg', box).textContent = str(message);
        var bar = mk('div', 'w-dialog-buttons', box);
        function close(fn) { ov.remove(); box.remove(); if (fn) fn(); }
        var first = null;
        buttons.forEach(function (b) {
            var btn = mk('button', 'w-btn', bar);
            btn.type = 'button';
            btn.textContent = b[0];
            btn.onclick = function () { close(b[1]); };
            first = first || btn;
        });
        x.onclick = function () { close(buttons[buttons.length - 1][1]); };
        var r = box.getBoundingClientRect();
        box.style.left = Math.max(0, (window.innerWidth - r.width) / 2) + 'px';
        box.style.top = Math.max(0, (window.innerHeight - r.height) / 3) + 'px';
        if (first) first.focus();
    }
    function toast(title, message, ms) {
        var host = document.getElementById('w-toasts') || mk('div', '', document.body);
        host.id = 'w-toasts';
        var t = mk('div', 'w-toast', host);
        if (title) mk('div', 'w-toast-title', t).textContent = title;
        mk('div', null, t).textContent = str(message);
        t.onclick = function () { t.remove(); };
        setTimeout(function () { t.remove(); }, ms > 0 ? ms : 3000);
    }
    function copyText(text) {
        if (navigator.clipboard && window.isSecureContext) return navigator.clipboard.writeText(text).catch(function () { copyByCommand(text); });
        copyByCommand(text);
    }
    function copyByCommand(text) {
        var ta = mk('textarea', 'w-offscreen', document.body);
        ta.value = text;
        ta.select();
        try { document.execCommand('copy'); } catch (e) { /* nothing more to try */ }
        ta.remove();
    }
    function clickLink(href, download) {
        var a = mk('a', 'w-offscreen', document.body);
        a.href = href;
        if (download) a.download = '';
        a.click();
        a.remove();
    }

    // ---------------------------------------------------------------- window commands (id "")

    var WIN = {
        windowId: function (id) { winId = str(id); },
        addRoot: function (id) {
            var c = comps[id];
            if (!c) return;
            var p = comps[c.parent];
            if (p) unplace(p, c);
            rootEl.appendChild(c.el);
        },
        detachRoot: function (id) {
            var c = comps[id];
            if (c && c.el.parentNode === rootEl) c.el.remove();
        },
        msgBox: function (title, message) { dialog(title, message, [['OK']]); },
        confirm: function (title, message, kind, confirmId) {
            function answer(evt) { return function () { send('', evt, confirmId); }; }
            var b = [['Yes', answer(EV.Yes_Pressed)], ['No', answer(EV.No_Pressed)]];
            if (kind === 'YesNoCancel') b.push(['Cancel', answer(EV.Cancel_Pressed)]);
            dialog(title, message, b);
        },
        notify: function (title, message, ms) { toast(str(title), message, ms); },
        setUrl: function (url) { try { history.pushState(null, '', url); } catch (e) { console.warn('wasp: setUrl', e); } },
        openWindow: function (url, target) { window.open(url, target || '_blank'); },
        email: function (address) { clickLink('mailto:' + str(address), false); },
        clipboard: function (message, text) { copyText(str(text)); if (message) toast('', message, 2000); },
        download: function (url) {
            if (/[?&]open=true/.test(url)) window.open(url, '_blank'); else clickLink(url, true);
        },
        print: function (html, target) {
            var w = window.open('', '_blank');
            if (w) {
                w.document.open();
                w.document.write(str(html));
                w.document.close();
                if (target !== 'Screen') setTimeout(function () { w.focus(); w.print(); }, 300);
                return;
            }
            // Pop-ups blocked: print from a hidden frame, or show the document in a frame.
            var f = mk('iframe', target === 'Screen' ? 'w-printview' : 'w-offscreen', document.body);
            f.srcdoc = str(html);
            f.onload = function () {
                if (target === 'Screen') {
                    f.style.zIndex = 150000 + (++zTop);
                    var x = mk('button', 'w-btn w-printview-close', document.body);
                    x.textContent = 'Close';
                    x.style.zIndex = f.style.zIndex + 1;
                    x.onclick = function () { f.remove(); x.remove(); };
                } else {
                    f.contentWindow.print();
                    setTimeout(function () { f.remove(); }, 1000);
                }
            };
        },
        logout: function () { location.reload(); },
        setTitle: function (title) { document.title = str(title); },
        debug: function (on) { debugOn = !!on; }
    };

    // ---------------------------------------------------------------- start

    function start() {
        rootEl = mk('div', '', document.body);
        rootEl.id = 'w-root';
        document.addEventListener('mousedown', function (e) {
            lastMouse = { x: e.clientX, y: e.clientY };
            if (!e.target.closest('.w-menu')) closeMenus();
        }, true);
        document.addEventListener('contextmenu', function (e) { lastMouse = { x: e.clientX, y: e.clientY }; }, true);
        document.addEventListener('keydown', function (e) { if (e.key === 'Escape') closeMenus(); });
        window.addEventListener('pagehide', function () {
            if (!winId || !navigator.sendBeacon) return;
            navigator.sendBeacon('/NotifyEvent', new Blob([eventBody({ id: '', evt: EV.Closed, data: '', mask: '' })], { type: 'application/json' }));
        });
        send('', EV.Start, location.pathname + location.search);
    }
    if (document.body) start(); else document.addEventListener('DOMContentLoaded', start);

    // For checks from the browser console.
    window.wasp = { comps: comps, send: send, apply: apply, EV: EV };
})();
