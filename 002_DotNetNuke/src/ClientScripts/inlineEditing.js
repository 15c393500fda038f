// Placeholder of the inline editing script: advancedmode.js posts the edited block.
