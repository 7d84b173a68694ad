$(() => {
  const region = $('.eui-center-window-region');
  if (!region.text().trim()) region.text(document.title);
});
