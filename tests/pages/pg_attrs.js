import { pg } from './pg_lib.js';
