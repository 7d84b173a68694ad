// The page side of JalsaRix. The .NET code drives _e by script; _e calls back into .NET through the
// objects WebUI binds (_webUI, _api, _pageInternal, include, myApp, _page and the page's handlers).
(() => {
  if (window._e) return;

  const _e = window._e = {
    clickHandlers: [],
    rafRequest: null,
    post_cutscene_page: '',
    fullScreen: false,
    windowed: true,
    minimized: false,
    sysytemWarningStripVisible: false,
    UIScale: 1,
    zoomDelta: 1,
    usingDefaultPageHandler: false,
    useEmbeddedLibrariesAndCSS: false,

    // Page hooks: a page replaces these to take part.
    pageContentComplete: () => {},
    gameLoop30Update: delta => {},
    gameLoop60Update: delta => {},
    onPersistPageState: null, // () => state to keep when the page is left
    onRestorePageState: null, // state => void, on coming back to the page

    exec: (fn, ms) => setTimeout(fn, ms),
    debugMsg: msg => console.log(msg),
    setActiveTab: (selector, tab) => $(selector).tab('change tab', tab),
    dropdownSetSelected: (selector, value) => $(selector).dropdown('set selected', value),
    fireJSEvent: (name, args) => $(document).trigger(name.toLowerCase(), args || {}),
    showGlobalDimmer: (color, opacity) => $('#eui-global-dimmer').css({ background: color, opacity: opacity }).show(),
    hideGlobalDimmer: () => $('#eui-global-dimmer').hide(),
    hidePleaseWait: () => _api.hidePleaseWait(),
    fadeOutPage: () => $('body').fadeOut(200),
    tweenComplete: (selector, uuid, custom) => _webUI.tweenCompleteCallback(uuid),

    cutsceneComplete() {
      if (_e.post_cutscene_page) window.location.href = _e.post_cutscene_page;
    },

    pageUnload() {
      _e.gameLoop30.stop();
      _e.gameLoop60.stop();
      cancelAnimationFrame(_e.rafRequest);
    },

    persistPageStateInvoke(id) {
      const state = _e.onPersistPageState ? _e.onPersistPageState() : undefined;
      if (state !== undefined) _api.setGlobalState('pageState:' + id, JSON.stringify(state));
    },

    async restorePageStateInvoke(id) {
      _api.RestorePageState();
      $('.main-content').scrollTop(window._euiScrollPos || 0);
      const state = await _api.getGlobalState('pageState:' + id, null);
      if (state != null && _e.onRestorePageState) _e.onRestorePageState(JSON.parse(state));
    },

    // POSTs JSON and resolves with the parsed reply (or the text when it is not JSON).
    post(url, data) {
      return fetch(url, { method: 'POST', body: JSON.stringify(data === undefined ? {} : data) })
        .then(r => r.text())
        .then(text => { try { return JSON.parse(text); } catch (e) { return text; } });
    },

    ajaxCallTo: (api, method, data) => _e.post(`ajax://${api}/${method}`, data),

    // Calls a method of the page handler through SchemePage: method(webUI, jsonText).
    callPage: (method, data) => _e.post('http://page/', { method: method, json: JSON.stringify(data === undefined ? {} : data) }),

    bind(names) {
      names = names.filter(Boolean);
      return window.CefSharp && names.length ? CefSharp.BindObjectAsync(...names) : Promise.resolve();
    },
  };

  /*INJECT*/

  const gameLoop = (ms, tick) => {
    let timer = null;
    let last = 0;
    return {
      start() {
        if (timer) return;
        last = performance.now();
        timer = setInterval(() => {
          const now = performance.now();
          tick(now - last);
          last = now;
        }, ms);
      },
      stop() {
        clearInterval(timer);
        timer = null;
      },
    };
  };
  _e.gameLoop30 = gameLoop(33, delta => _webUI.gameLoop30(delta));
  _e.gameLoop60 = gameLoop(16, delta => _webUI.gameLoop60(delta));

  for (const side of ['Left', 'Center', 'Right']) {
    _e[`set${side}WindowRegion`] = html => $(`.eui-${side.toLowerCase()}-window-region`).html(html);
  }

  _e.ready = _e.bind(['_webUI', '_api', '_pageInternal', 'include', 'myApp', '_page']);
  $(() => _e.bind([window._activeHandlerBoundObjectName, ...(window._includesToBind || []), ...(window._modalsToBind || [])]));
  window.addEventListener('load', () => _e.pageContentComplete());

  $(document).on('click', e => {
    for (const [selector, id] of _e.clickHandlers) {
      const el = $(e.target).closest(selector)[0];
      if (el) _api.clickHandlerFired(id, el.outerHTML);
    }
  });

  const windowCommands = { close: 'close', min: 'min', full: 'full', restore: 'restore', shrink: 'shrink', scale: 'expand' };
  for (const [name, command] of Object.entries(windowCommands)) {
    $(document).on('click', `.eui-win-${name}, .eui-win-${name}-user`, function () {
      if (!$(this).hasClass('disabled')) _api.win(command);
    });
  }

  // A link to pagemodal://Name?k=v opens that page modal (OnShowFromLink) instead of navigating.
  $(document).on('click', 'a[href^="pagemodal://"]', e => {
    e.preventDefault();
    _webUI.showPageModal(e.currentTarget.getAttribute('href'), null, false);
  });

  $(document).on('click', '.system-warning-strip .close', () => {
    $('.system-warning-strip').hide();
    _e.sysytemWarningStripVisible = false;
    _webUI.UserDismissedRezWarning();
    _webUI.SystemWarningStripHidden();
  });

  // The wheel goes to .NET a notch at a time: deltaY 1 up, -1 down (the DOM's sign turned), deltaFactor
  // the notch's size. With Ctrl held, WebUI.MouseWheel steps the UI size.
  window.addEventListener('wheel', e => _webUI.MouseWheel(-Math.sign(e.deltaX), -Math.sign(e.deltaY), Math.abs(e.deltaY || e.deltaX)), { passive: true });

  // The back key navigates back unless a text field has the focus.
  $(document).on('focusin focusout', 'input, textarea, select, [contenteditable]', e => _api.inputFocus(e.type === 'focusin'));

  // History entries keep the scroll position .NET holds when the page is left.
  let scrollTimer = null;
  document.addEventListener('scroll', e => {
    if (e.target !== document && !$(e.target).is('.main-content')) return;
    clearTimeout(scrollTimer);
    const pos = e.target === document ? window.scrollY : e.target.scrollTop;
    scrollTimer = setTimeout(() => _api.setScrollPos(pos), 100);
  }, true);
})();
