/*! Adds jQuery to a scraped page. */
(() => {
  const script = document.createElement('script');
  script.src = 'http://dll/jquery-3.5.0.min.js';
  (document.head || document.documentElement).appendChild(script);
})();
