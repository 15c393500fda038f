// Licence Activation: the page's dialog library; the plain page shows its panels inline and needs none.
